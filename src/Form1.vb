''' <summary>
''' Main window of the meter program. Loading opens the link, using the first argument or a search
''' for the meter, and enables Timer1. Each tick runs GetData and shows a status line above the 41
''' stored values. Button1 copies six text boxes into SendData and calls SendMode then Receive1.
''' Button2 and Button3 run FileToProgram and ProgramToFile, and closing the window runs Shutdown.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim args() As String = Environment.GetCommandLineArgs()
        Dim devicePath As String = ""
        ' The device path is this program's own first argument, not that of a host that loads it.
        If args.Length > 1 AndAlso Reflection.Assembly.GetEntryAssembly() Is Me.GetType().Assembly Then
            devicePath = args(1)
        End If
        frmMy = Me
        ' USB_open returns 1 or 0, and USBOK keeps that result for Timer1_Tick to test; an empty
        ' devicePath makes it search the hidraw nodes for the two ids.
        USBOK = USBCode.USB_open(MyVendorID, MyProductID, devicePath)
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer1.Tick
        GetData()
        Dim st As String
        If USBOK = 0 Then
            st = "USB device not found"
        Else
            st = s2 & "   Temp " & TempV & "   " & Save420 & Save4202nd & "   KC " & KC
        End If
        For n As Integer = 0 To 40
            st = st & vbCrLf & Datainfo(n, 0) & " = " & RecData(n)
        Next n
        Label1.Text = st
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        SendData(0) = TextBox1.Text
        SendData(1) = TextBox2.Text
        SendData(2) = TextBox3.Text
        SendData(3) = TextBox4.Text
        SendData(4) = TextBox5.Text
        SendData(5) = TextBox6.Text
        SendMode()
        Receive1()
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button2.Click
        FileToProgram()
    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button3.Click
        ProgramToFile()
    End Sub

    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Shutdown()
    End Sub

End Class
