' A plain stand-in for the ultrasonic level meter on USB HID, which can't be had here. It reads the
' program's 9-byte reports from standard input and writes the meter's 8-byte frames to standard
' output; socat joins it to a pty that the program opens as it would the meter's hidraw node.
Imports System.IO
Imports System.Threading

Module Meter

    Private Output As Stream

    ' Writes one frame: 85, bank, slot, four bytes, 170.
    Sub SendFrame(ByVal bank As Byte, ByVal slot As Byte, ByVal b() As Byte)
        SyncLock Output
            Output.Write(New Byte() {85, bank, slot, b(0), b(1), b(2), b(3), 170}, 0, 8)
            Output.Flush()
        End SyncLock
    End Sub

    ' Every 500 ms the reading at 25 degrees and the measured distance in counts.
    Sub Readings(ByVal counts As Object)
        Dim d As Int32 = counts
        Do
            SendFrame(6, 0, New Byte() {125, 0, d \ 256, d Mod 256})
            Thread.Sleep(500)
        Loop
    End Sub

    Function Main(ByVal args() As String) As Integer
        Dim input As Stream = Console.OpenStandardInput()
        Output = Console.OpenStandardOutput()
        Dim reader As New Thread(AddressOf Readings)
        reader.IsBackground = True
        reader.Start(Int32.Parse(args(0)))
        Dim report(8) As Byte
        Do
            ' One report: 0, 8, bank, slot, four data bytes, and a last byte.
            Dim got As Int32 = 0
            Do While got < 9
                Dim n As Int32 = input.Read(report, got, 9 - got)
                If n <= 0 Then Return 0
                got = got + n
            Loop
            Console.Error.WriteLine(report(2) & ", " & report(3) & ", " & report(4) & " " & report(5) & " " & report(6) & " " & report(7))
            ' Banks 0 to 5 are confirmed as the meter stores them.
            If report(2) <= 5 Then
                SendFrame(report(2), report(3), New Byte() {report(4), report(5), report(6), report(7)})
            End If
        Loop
    End Function

End Module
