' Frames put into the receive ring as the link fills it, then decoded by GetData.
Public Class LinkTests

    Private Sub Feed(ByVal start As Integer, ByVal ParamArray b() As Integer)
        For q As Integer = 0 To b.Length - 1
            ' Bytes wrap at 256 as ReadLoop wraps WritePoint, so a frame can cross the end of the
            ' ring.
            USBCode.CommData((start + q) And 255) = b(q)
        Next q
        GetData()
    End Sub

    Private Sub Setup(ByVal units As Integer, ByVal mode As Integer)
        Array.Clear(USBCode.CommData, 0, 256)
        Array.Clear(RecData, 0, RecData.Length)
        RecData(0) = units
        RecData(2) = mode
        RecData(19) = 10
        RecData(31) = 10
        RecData(22) = 4
        RecData(23) = 20
        UpdateCount = 0
        modeltype = 0
    End Sub

    <Fact>
    Public Sub ReadingInUnitsAndModes()
        Setup(1, 1)
        ' 10·256 + 140 = 2700 counts, shown as "3.00" in unit 1; 125 gives TempV 25.
        Feed(0, 85, 6, 0, 125, 0, 10, 140, 170)
        Assert.Equal(25, TempV)
        Assert.Equal("3.00", s2)
        Assert.Equal(3, DistS)
        ' GetData zeroes the bytes of a frame it has decoded.
        Assert.Equal(0, CInt(USBCode.CommData(0)))
        Setup(3, 1)
        Feed(10, 85, 6, 0, 125, 0, 10, 140, 170)
        Assert.Equal("0.914", s2)
        Setup(1, 2)
        Feed(20, 85, 6, 0, 125, 0, 10, 140, 170)
        ' In mode 2 the same reading becomes 7, which is 10 less 3; Setup puts 10 in both
        ' RecData(19) and RecData(31).
        Assert.Equal("7.00", s2)
        Assert.Equal(7, DistS)
    End Sub

    <Fact>
    Public Sub CurrentOutputAndFailSafe()
        Setup(1, 1)
        ' 17·256 + 148 = 4500 counts gives 12.00 mA.
        Feed(0, 85, 6, 0, 125, 0, 17, 148, 170)
        Assert.Equal("4-20mA = 12.00 ", Save420)
        RecData(14) = 2
        Feed(0, 85, 6, 0, 125, 0, 35, 41, 170)
        Assert.Equal(1, FailSafeHold)
        Assert.Equal("4-20mA = 22.00", Save420)
    End Sub

    <Fact>
    Public Sub SecondChannelAndKC()
        Setup(1, 1)
        Feed(0, 85, 6, 4, 0, 0, 17, 148, 170)
        Assert.Equal(5, DistS2nd)
        Assert.Equal(" , 12.00 ", Save4202nd)
        ' 68 154 83 51 are the single-precision bits of about 1234.6, which KC holds rounded to
        ' 1235.
        Feed(0, 85, 6, 1, 68, 154, 83, 51, 170)
        Assert.Equal(1235, KC)
        modeltype = 1
        Feed(0, 85, 6, 1, 10, 140, 0, 0, 170)
        Assert.Equal(3, DistS2nd)
    End Sub

    <Fact>
    Public Sub FrameAcrossTheEndOfTheRing()
        Setup(1, 1)
        ' Starting at 252, the frame wraps to index 3, and its last byte is zeroed there too.
        Feed(252, 85, 6, 0, 125, 0, 10, 140, 170)
        Assert.Equal(3, DistS)
        Assert.Equal(0, CInt(USBCode.CommData(3)))
    End Sub

    <Fact>
    Public Sub ParameterBanks()
        Setup(1, 1)
        RecData(29) = 0
        Feed(0, 85, 0, 0, 130, 10, 2, 28, 170)
        Assert.Equal(1, modeltype)
        Assert.Equal(2, RecData(0))
        Assert.Equal(2, RecData(2))
        Feed(0, 85, 1, 0, 3, 232, 7, 8, 170)
        Assert.Equal(1, RecData(16))
        Assert.Equal(-1, RecData(17))
        ' 64 32 0 0 are the bits of 2.5; with RecData(0) at 2 from the bank-0 frame, DataParm(4)
        ' gets 2.5/12.
        Feed(0, 85, 2, 4, 64, 32, 0, 0, 170)
        Assert.Equal(2.5, RecData(34))
        Assert.Equal(2.5 / 12, DataParm(4), 6)
        ' 1350 and 1800 counts give table entries 1.5 and 2, at 900 counts per unit.
        Feed(0, 85, 4, 1, 5, 70, 7, 8, 170)
        Assert.Equal(1.5, LinearTable(2, 1))
        Assert.Equal(2, LinearTable(3, 1))
        Feed(0, 85, 5, 3, 67, 122, 0, 0, 170)
        Assert.Equal(250, LinearTable(3, 2))
        Assert.Equal(63, ComRec)
    End Sub

End Class
