''' <summary>
''' With no meter attached, opening the window must set frmMy, start Timer1, leave USBOK at 0 and
''' show the not-found line.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartOpensWindowAndTimer()
        Dim f As New Form1()
        f.Show()
        USBCode.DelayMilSec(1200)
        Assert.Same(f, frmMy)
        Assert.True(f.Timer1.Enabled)
        Assert.Equal(0, USBOK)
        Assert.StartsWith("USB device not found", f.Label1.Text)
        f.Close()
    End Sub

End Class
