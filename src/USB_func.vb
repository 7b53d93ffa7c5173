Imports System.IO
Imports System.Threading

Namespace HID_Test_Application

    ''' <summary>
    ''' The USB HID link to the meter: a hidraw node, or a device path such as a pty.
    ''' </summary>
    Public Class USB_func

        ''' <summary>
        ''' 256-byte receive ring. The reader thread writes each byte at WritePoint, which wraps at
        ''' 256; GetData scans it and zeroes what it decodes.
        ''' </summary>
        Public CommData(255) As Byte
        Private WritePoint As Int32
        Private Link As FileStream

        ''' <summary>
        ''' Opens DevicePath, or when it is empty the hidraw node of the meter, and starts reading.
        ''' Returns 1 when open, 0 when no meter is found.
        ''' </summary>
        Public Function USB_open(ByVal VendorID As Int32, ByVal ProductID As Int32, ByVal DevicePath As String) As Int32
            If DevicePath = "" Then DevicePath = FindHidraw(VendorID, ProductID)
            If DevicePath = "" Then Return 0
            Try
                Link = New FileStream(DevicePath, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Catch ex As Exception
                Link = Nothing
                Return 0
            End Try
            Dim Reader As New Thread(AddressOf ReadLoop)
            Reader.IsBackground = True
            Reader.Start()
            Return 1
        End Function

        ''' <summary>
        ''' Finds the /dev/hidrawN whose uevent holds HID_ID=0003:VVVVVVVV:PPPPPPPP, or "".
        ''' </summary>
        Private Function FindHidraw(ByVal VendorID As Int32, ByVal ProductID As Int32) As String
            Dim id As String = "HID_ID=0003:" & VendorID.ToString("X8") & ":" & ProductID.ToString("X8")
            If Not Directory.Exists("/sys/class/hidraw") Then Return ""
            For Each node As String In Directory.GetFileSystemEntries("/sys/class/hidraw")
                Dim uevent As String = Path.Combine(node, "device/uevent")
                If File.Exists(uevent) AndAlso File.ReadAllText(uevent).ToUpper().Contains(id) Then
                    Return "/dev/" & Path.GetFileName(node)
                End If
            Next
            Return ""
        End Function

        ' Puts every byte read into the ring until the link closes.
        Private Sub ReadLoop()
            Dim buf(63) As Byte
            Dim n As Int32
            Try
                Do
                    n = Link.Read(buf, 0, buf.Length)
                    If n <= 0 Then Exit Do
                    For q As Int32 = 0 To n - 1
                        CommData(WritePoint) = buf(q)
                        WritePoint = (WritePoint + 1) And 255
                    Next q
                Loop
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Writes one report; byte 0 is the report id. Nothing when no meter is open.
        ''' </summary>
        Public Sub USB_send(ByVal bData() As Byte)
            If Link Is Nothing Then Exit Sub
            Try
                Link.Write(bData, 0, bData.Length)
                Link.Flush()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Waits ms milliseconds while the window keeps handling its events.
        ''' </summary>
        Public Sub DelayMilSec(ByVal ms As Int32)
            Dim t As Date = Now.AddMilliseconds(ms)
            Do While Now < t
                Application.DoEvents()
                Thread.Sleep(5)
            Loop
        End Sub

        Public Sub Shutdown()
            If Link Is Nothing Then Exit Sub
            Link.Close()
            Link = Nothing
        End Sub

    End Class

End Namespace
