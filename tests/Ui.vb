Imports System.Diagnostics
Imports System.Threading

' Answers the program's dialogs and message boxes with xdotool under Xvfb.
Module Ui

    Public Function Xdotool(ByVal args As String) As Integer
        Dim p As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return p.ExitCode
    End Function

    ''' <summary>
    ''' Runs action (which shows the file dialog titled title) while another thread types path into
    ''' the dialog and then presses Return until the message box that follows is answered.
    ''' </summary>
    Public Sub WithDialog(ByVal title As String, ByVal path As String, ByVal action As Action)
        Dim done As Boolean = False
        Dim typist As New Thread(
            Sub()
                Xdotool("search --sync --onlyvisible --name """ & title & """")
                Xdotool("type --delay 10 """ & path & """")
                Xdotool("key Return")
                Do While Xdotool("search --onlyvisible --name """ & title & """") = 0
                    Thread.Sleep(100)
                Loop
                For n As Integer = 1 To 20
                    Thread.Sleep(700)
                    If done Then Exit For
                    Xdotool("key Return")
                Next n
            End Sub)
        typist.Start()
        action()
        done = True
        typist.Join()
    End Sub

End Module
