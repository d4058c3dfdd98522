Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Public Class Form7Tests
    <Fact> Sub Probe()
        File.AppendAllText("/tmp/probe.txt", vbLf & "STARTUP " & Application.StartupPath & " BASE " & AppDomain.CurrentDomain.BaseDirectory & " CWD " & Directory.GetCurrentDirectory())
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   File.AppendAllText("/tmp/probe.txt", vbLf & "FORM " & f.GetType().FullName)
                                   For Each fi In f.GetType().GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
                                       If fi.FieldType Is GetType(String) Then File.AppendAllText("/tmp/probe.txt", vbLf & "  " & fi.Name & "=" & CStr(fi.GetValue(f)))
                                   Next
                                   If f.GetType().Name = "MessageBoxForm" Then f.Close()
                               Next
                           End Sub
        t.Start()
        MsgBox("hello there")
        t.Stop()
    End Sub
End Class
