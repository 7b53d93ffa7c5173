Imports System.Diagnostics
Imports System.IO

' Send through the window's Send button and USB_func to the meter's stand-in, started as the README
' starts it, whose standard error logs each report it reads.
Public Class SendTests

    Private Log As New List(Of String)

    Private Function StartMeter(ByVal pty As String) As Process
        Dim meter As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/bin/Debug/net48/Meter.exe"))
        Dim info As New ProcessStartInfo("socat", "PTY,link=" & pty & ",raw,echo=0,wait-slave EXEC:""mono " & meter & " 2700""")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Dim p As Process = Process.Start(info)
        ' ErrorDataReceived runs on another thread, so Log is only touched under its lock.
        AddHandler p.ErrorDataReceived, Sub(s, e) If e.Data IsNot Nothing Then SyncLock Log : Log.Add(e.Data) : End SyncLock
        p.BeginErrorReadLine()
        Do Until File.Exists(pty)
            Threading.Thread.Sleep(50)
        Loop
        Return p
    End Function

    Private Sub Send(ByVal f As Form1, ByVal ParamArray values() As String)
        Dim boxes() As TextBox = {f.TextBox1, f.TextBox2, f.TextBox3, f.TextBox4, f.TextBox5, f.TextBox6}
        For n As Integer = 0 To 5
            boxes(n).Text = If(n < values.Length, values(n), "")
        Next n
        f.Button1.PerformClick()
        ' DelayMilSec keeps the form's events running, so the echoed frame can arrive and be
        ' decoded before the checks.
        USBCode.DelayMilSec(1500)
    End Sub

    Private Function Logged() As String()
        SyncLock Log
            Return Log.ToArray()
        End SyncLock
    End Function

    <Fact>
    Public Sub SendStoresParametersAndRefusesBadValues()
        Dim pty As String = Path.Combine(Path.GetTempPath(), "meter" & Now.Ticks & ".pty")
        Dim socat As Process = StartMeter(pty)
        Try
            Dim f As New Form1()
            f.Show()
            USBOK = USBCode.USB_open(MyVendorID, MyProductID, pty)
            Assert.Equal(1, USBOK)
            RecData(0) = 1
            ' With RecData(0) = 1, the values 1 and 10 go out as 3·256 + 132 = 900 and 35·256 + 40
            ' = 9000 counts.
            Send(f, "1", "1", "1", "10")
            Assert.Equal(1, RecData(18))
            Assert.Equal(10, RecData(19))
            ' 65 72 0 0 are the single-precision bits of 12.5.
            Send(f, "2", "0", "12.5")
            Assert.Equal(12.5, RecData(30))
            Send(f, "4", "0", "1.5", "2")
            Assert.Equal(1.5, LinearTable(0, 1))
            Assert.Equal(2, LinearTable(1, 1))
            Send(f, "5", "2", "250")
            Assert.Equal(250, LinearTable(2, 2))
            ' 100 would be 90000 counts, above 65535, and the expected log has no second bank-1
            ' entry, so nothing reaches the meter.
            Send(f, "1", "1", "100", "10")
            Send(f, "6", "2", "1")
            ' Unlike the value 1 above, 12345 in bank 6 leaves no entry in the log.
            Send(f, "6", "2", "12345")
            Assert.Equal({"1, 1, 3 132 35 40", "2, 0, 65 72 0 0", "4, 0, 5 70 7 8", "5, 2, 67 122 0 0", "6, 2, 170 0 0 0"}, Logged())

            f.Close()
            ' After the window closes, this send must leave the log at five entries.
            Send(f, "0", "0", "1", "0", "1", "0")
            Assert.Equal(5, Logged().Length)
        Finally
            If Not socat.HasExited Then socat.Kill()
        End Try
    End Sub

End Class
