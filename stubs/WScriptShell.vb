' Stand-in for the WScript.Shell COM object, compiled into the program: CreateObject("WScript.Shell")
' finds this class by its ProgId. Only Popup is here, the one member the program calls.
Imports System.Runtime.InteropServices

<ComVisible(True), ProgId("WScript.Shell")>
Public Class WScriptShell
    ''' <summary>
    ''' Shows text under title with an OK button and closes itself after secondsToWait seconds
    ''' (0: waits for the button). Returns -1 when it closed itself, 1 when OK was pressed. As
    ''' WScript.Shell's box, it has no owner and leaves the program's windows enabled; the call
    ''' returns when it closes, and the program's messages go on being handled meanwhile.
    ''' </summary>
    Public Function Popup(ByVal text As String, Optional ByVal secondsToWait As Integer = 0,
                          Optional ByVal title As String = "Windows Script Host",
                          Optional ByVal type As Integer = 0) As Integer
        Dim result As Integer = -1
        Using box As New Form, label As New Label, ok As New Button, timer As New Timer
            box.Text = title
            box.FormBorderStyle = FormBorderStyle.FixedDialog
            box.StartPosition = FormStartPosition.CenterScreen
            box.TopMost = True
            box.ClientSize = New Size(300, 90)
            label.Text = text
            label.SetBounds(10, 10, 280, 40)
            ok.Text = "OK"
            ok.SetBounds(110, 55, 80, 25)
            AddHandler ok.Click, Sub()
                                     result = 1
                                     box.Close()
                                 End Sub
            box.Controls.Add(label)
            box.Controls.Add(ok)
            box.AcceptButton = ok
            If secondsToWait > 0 Then
                timer.Interval = secondsToWait * 1000
                AddHandler timer.Tick, Sub()
                                           timer.Stop()
                                           box.Close()
                                       End Sub
                timer.Start()
            End If
            Dim closed = False
            AddHandler box.FormClosed, Sub() closed = True
            box.Show()
            Do Until closed
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
        End Using
        Return result
    End Function
End Class
