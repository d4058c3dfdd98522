' A stand-in for the Wolfram kernel's .NET/Link (Wolfram.NETLink), which needs the kernel, a
' host program that is not to be had here. Only the members Low-T Topo calls are present. The
' kernel's mathematics is not rebuilt: each expression handed over is written to standard output.
Imports System.Drawing
Imports System.Text.RegularExpressions

Namespace Wolfram.NETLink

    Public Interface IKernelLink
        Sub WaitAndDiscardAnswer()
        Function EvaluateToOutputForm(ByVal expr As String, ByVal pageWidth As Integer) As String
        Function EvaluateToImage(ByVal expr As String, ByVal width As Integer, ByVal height As Integer) As Image
        Sub Close()
    End Interface

    Public Class MathLinkFactory
        Public Shared Function CreateKernelLink() As IKernelLink
            Return New KernelLink()
        End Function
    End Class

    Friend Class KernelLink
        Implements IKernelLink

        ' Set by Close; a closed link hands nothing on and answers Nothing.
        Private closed As Boolean

        Public Sub WaitAndDiscardAnswer() Implements IKernelLink.WaitAndDiscardAnswer
        End Sub

        ' An assignment of a string literal answers with the string's value, its escapes undone,
        ' as OutputForm shows it; anything else answers "".
        Public Function EvaluateToOutputForm(ByVal expr As String, ByVal pageWidth As Integer) As String Implements IKernelLink.EvaluateToOutputForm
            If closed Then Return Nothing
            Console.WriteLine(expr)
            Dim m As Match = Regex.Match(expr, "^\s*\w+\s*=\s*""((?:[^""\\]|\\.)*)""\s*;?\s*$", RegexOptions.Singleline)
            If Not m.Success Then Return ""
            Return Regex.Replace(m.Groups(1).Value, "\\(.)", Function(c) If(c.Groups(1).Value = "n", vbLf, If(c.Groups(1).Value = "t", vbTab, c.Groups(1).Value)))
        End Function

        Public Function EvaluateToImage(ByVal expr As String, ByVal width As Integer, ByVal height As Integer) As Image Implements IKernelLink.EvaluateToImage
            If closed Then Return Nothing
            Console.WriteLine(expr)
            Dim b As New Bitmap(If(width > 0, width, 360), If(height > 0, height, 220))
            Using g As Graphics = Graphics.FromImage(b)
                g.Clear(Color.White)
            End Using
            Return b
        End Function

        Public Sub Close() Implements IKernelLink.Close
            closed = True
        End Sub
    End Class

End Namespace
