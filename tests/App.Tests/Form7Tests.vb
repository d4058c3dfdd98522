Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Low
Imports Xunit

' Form7 as the program joins it, with the stand-in kernel of stubs/ printing what it is handed.
Public Class Form7Tests
    ''' <summary>
    ''' Every Console write made during a test lands in this writer, so its ToString holds all the
    ''' text handed to the kernel so far, in order.
    ''' </summary>
    Private ReadOnly Kernel As New Gate
    Private ReadOnly Shown As New List(Of String)
    ''' <summary>
    ''' Caption of the button the answering timer clicks in any modal window that is not a message
    ''' box; a test sets it to "Cancel" before a later Browse.
    ''' </summary>
    Private Choice As String = "OK"

    Sub New()
        ' xUnit builds a fresh instance for each test, so each test gets its own Kernel, Shown and
        ' Choice.
        Console.SetOut(Kernel)
    End Sub

    ' Shows the form; a timer answers its modal windows: a message box is read and closed, the
    ' folder dialog gets Choice clicked.
    Private Function Open() As Form7
        ' The timer ticks only while this thread pumps messages, that is, inside a modal loop or
        ' Until's DoEvents.
        Dim f As New Form7, t As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler t.Tick, Sub()
                               For Each m As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
                                   ' A window with the private field msgbox_text counts as a
                                   ' message box, and its text is appended to Shown in the order
                                   ' the boxes appear.
                                   Dim text = m.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   If text Is Nothing Then
                                       ' Any other modal window must have a button captioned
                                       ' Choice, or First throws on the tick.
                                       m.Controls.OfType(Of Button).First(Function(b) b.Text = Choice).PerformClick()
                                   Else
                                       Shown.Add(CStr(text.GetValue(m)))
                                       m.Close()
                                   End If
                               Next
                           End Sub
        ' Stops the answering timer from ticking after the form is gone.
        AddHandler f.Disposed, Sub() t.Dispose()
        f.Show()
        Return f
    End Function

    ' Holds the thread that hands the kernel a model inside that call until Go is set.
    Private Class Gate
        Inherits StringWriter
        ''' <summary>
        ''' Starts signalled, so writes pass straight through until a test calls Reset.
        ''' </summary>
        Public ReadOnly Go As New Threading.ManualResetEvent(True)
        Public Overrides Sub WriteLine(value As String)
            MyBase.WriteLine(value)
            ' Only a line opening with ClearAll[ can block, and it blocks the writing thread, not
            ' the test.
            If value.StartsWith("ClearAll[") Then Go.WaitOne()
        End Sub
    End Class

    ' Whether the form's last kernel link still answers, that is, was left open.
    Private Shared Function LinkOpen(f As Form7) As Boolean
        Dim ml = CType(GetType(Form7).GetField("ml", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), Wolfram.NETLink.IKernelLink)
        ' An open link echoes x="open" and answers "open", because the literal matches the
        ' assignment pattern; a closed link answers Nothing.
        Return ml.EvaluateToOutputForm("x=""open""", 0) IsNot Nothing
    End Function

    Private Shared Function Until(done As Func(Of Boolean)) As Boolean
        Dim stopAt = Now.AddSeconds(20)
        ' Pumping keeps the form's timer and the answering timer working; the wait gives up after
        ' 20 seconds.
        Do Until done() OrElse Now > stopAt
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        ' Checks once more, so a condition met on the last pass still counts.
        Return done()
    End Function

    <Fact> Sub LoadShowsDefaultsAndDeletesOldReport()
        File.WriteAllText("Report.txt", "old")
        File.WriteAllText("Backup_of_Report.txt", "old")
        Using f = Open()
            Assert.False(File.Exists("Report.txt") Or File.Exists("Backup_of_Report.txt"))
            Assert.Equal("0, 32, 56.2, 65, 80, 101.19, 115.3, 124.14,147.43, 162.5", f.TextBox18.Text)
            Assert.Equal("30", f.TextBox13.Text)
            Assert.NotNull(f.PictureBox2.Image)
            Assert.True(f.Timer1.Enabled)
        End Using
    End Sub

    <Fact> Sub RunHandsListsToKernelShowsReportAndImage()
        Dim dir = AppDomain.CurrentDomain.BaseDirectory ' the output folder when none is chosen
        Using f = Open()
            File.WriteAllText(dir & "Report.txt", "Misfit:0.5")
            ' Tabs, runs of spaces, CRLF and commas are all expected to end up as the one comma
            ' list {0,32,56.2,65}.
            f.TextBox18.Text = " 0," & vbTab & "32   56.2" & vbCrLf & "65 "
            f.TextBox17.Text = "0.3,0.4" & vbLf & "0.5" & vbTab & "0.6"
            f.TextBox16.Text = "70  60    50,40"
            f.Button3.PerformClick()
            Assert.True(Until(Function() Not f.Timer1.Enabled))
            Dim sent = Kernel.ToString()
            Assert.Contains(";xx0={0,32,56.2,65};BR0={0.3,0.4,0.5,0.6};TotalsamplesMeanT0={70,60,50,40};", sent)
            ' Backslashes in the folder are expected doubled, because backslash escapes inside a
            ' kernel string literal.
            Assert.Contains("dirtarget =""" & dir.Replace("\", "\\") & """;iT=30;recommandBRintial=3;lap=1.0*6;Ts=20;L0=25;Tm =600*1.0;", sent)
            Assert.Contains("result=Show[", sent)
            Assert.Equal(dir, f.TextBox20.Text)
            Assert.Equal("Misfit:0.5", f.TextBox19.Text)
            Assert.Equal("Misfit:0.5", File.ReadAllText(dir & "Backup_of_Report.txt"))
            Assert.NotNull(f.PictureBox1.Image)
            Assert.False(LinkOpen(f))
        End Using
    End Sub

    <Fact> Sub RunKeepsItsKernelWhenRunIsClickedAgain()
        Using f = Open()
            ' With Go reset, the run's thread stops inside its ClearAll write, so the first run is
            ' still in flight when Run is clicked again.
            Kernel.Go.Reset()
            f.Button3.PerformClick()
            Until(Function() Kernel.ToString().Contains("ClearAll["))
            ' An empty parameter makes the second click invalid, and the first run must still
            ' finish with its own values.
            f.TextBox5.Text = ""
            f.Button3.PerformClick()
            Kernel.Go.Set()
            Assert.True(Until(Function() Not f.Timer1.Enabled))
            Assert.Contains("result=Show[", Kernel.ToString())
        End Using
    End Sub

    <Fact> Sub EmptyParameterOrListShowsMessageAndRunsNothing()
        Using f = Open()
            f.TextBox5.Text = ""
            f.TextBox17.Text = ""
            f.Button3.PerformClick()
            f.TextBox5.Text = "400"
            f.Button3.PerformClick()
            ' The first click fails on both the parameter and the list; the second fails only on
            ' the list, giving two different messages.
            Until(Function() Shown.Count = 2)
            Assert.Equal({"Please input all parameters", "Please input Samples' Elevation"}, Shown)
            ' Leaves time for any run that started by mistake to reach the kernel.
            Threading.Thread.Sleep(300)
            Assert.DoesNotContain("ClearAll[", Kernel.ToString())
        End Using
    End Sub

    <Fact> Sub BrowseKeepsFolderThatSurvivesKernelRoundTrip()
        Dim d = Path.Combine(Path.GetTempPath(), "Low-T 低温")
        Directory.CreateDirectory(d)
        Using f = Open()
            f.FolderBrowserDialog1.SelectedPath = d
            f.Button5.PerformClick()
            ' The trailing "\\" is unescaped by the kernel's answer into a single backslash, which
            ' gives d & "\".
            Assert.Contains("dirtarget =""" & d & "\\""", Kernel.ToString())
            Assert.Equal(d & "\", f.TextBox20.Text)
            Choice = "Cancel"
            f.TextBox20.Text = ""
            f.Button5.PerformClick()
            ' Cancel on an emptied box is expected to bring back the last accepted folder.
            Assert.Equal(d & "\", f.TextBox20.Text)
            Assert.Empty(Shown)
        End Using
    End Sub

    <Fact> Sub FolderTheKernelReadsOtherwiseIsRefused()
        Dim d = Path.Combine(Path.GetTempPath(), "Low""T")
        Directory.CreateDirectory(d)
        Using f = Open()
            f.FolderBrowserDialog1.SelectedPath = d
            f.Button5.PerformClick()
            Assert.Equal("", f.TextBox20.Text)
            Assert.False(LinkOpen(f))
            f.Button3.PerformClick()
            ' A run with no folder falls back to the output folder.
            Assert.Equal(AppDomain.CurrentDomain.BaseDirectory, f.TextBox20.Text)
            Choice = "Cancel"
            f.Button5.PerformClick()
            ' Over both Browse clicks, exactly one message is expected.
            Assert.Equal({"Sorry, we can not recognize this Chinese directory name:, Please try another directory name"}, Shown)
        End Using
    End Sub
End Class
