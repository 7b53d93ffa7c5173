' The volume, flow and unit calls of Module1, with the values of their ''' examples.
Public Class CalcTests

    ''' <summary>
    ''' Clears the ring first so GetData has no bytes left from another test to decode, then places
    ''' the dimensions from DataParm(4) upward in the order given.
    ''' </summary>
    Private Sub Tank(ByVal ParamArray dims() As Double)
        Array.Clear(USBCode.CommData, 0, 256)
        GetData()
        For n As Integer = 0 To dims.Length - 1
            DataParm(4 + n) = dims(n)
        Next n
    End Sub

    <Fact>
    Public Sub VolumesBelowAndAboveTheirTransition()
        Tank(4, 1)
        Assert.Equal(31.94, SCTWHB(3), 2)
        Assert.Equal(0.8508, SCTWHB(0.5), 4)
        Tank(10, 4, 1)
        Assert.Equal(136.14, HCT(4), 2)
        ' HCT gives the same 136.14 at levels 4 and 5, so above 4 the volume in this tank stops
        ' growing.
        Assert.Equal(136.14, HCT(5), 2)
        Assert.Equal(27.185, HCT(1), 3)
        Assert.Equal(108.95, HCT(3), 2)
        Tank(4)
        ' With one dimension of 4, level 2 gives 16.755, half of (4/3)·π·2³ = 33.51.
        Assert.Equal(16.755, ST(2), 3)
    End Sub

    <Fact>
    Public Sub SRTAndSCTWCBMeetAtTheirTransition()
        Tank(4, 3, 2, 1, 2)
        Assert.Equal(50, SRT(5), 6)
        Assert.Equal(4, SRT(1), 6)
        Assert.Equal(0, SRT(0), 6)
        ' A level just under 2 must match SRT(2) to two places, so the two parts of SRT join there
        ' without a jump.
        Assert.Equal(SRT(2), SRT(1.9999), 2)
        Tank(4, 2, 3)
        Assert.Equal(7 * PI + 8 * PI, SCTWCB(5), 6)
        Assert.Equal(PI * 37 / 27, SCTWCB(1), 6)
        ' Just under 3 the result is near 7π, so the part above 3 adds the 8π seen at level 5.
        Assert.Equal(7 * PI, SCTWCB(2.9999), 2)
    End Sub

    <Fact>
    Public Sub FlowEquations()
        RecData(34) = 2
        RecData(35) = 1.5
        RecData(37) = 0.5
        DataParm(11) = 3
        ' With RecData(34) = 2 and RecData(35) = 1.5, 16 is 2·4^1.5; Equation2 gives three times
        ' that, matching DataParm(11) = 3.
        Assert.Equal(16, Equation1(4), 6)
        Assert.Equal(48, Equation2(4), 6)
        Assert.Equal(16, Equation3(4), 6)
        Assert.Equal(2 * 0.5 ^ 1.5 * Math.Sqrt(3), Equation4(1.5), 6)
        Assert.Equal(2 * Math.Sqrt(3), Equation4(4), 6)
        Assert.Equal(2 * 2 * 3 ^ 1.5, Equation5(4), 6)
        Assert.Equal(5.6, Equation6(1), 6)
        Assert.Equal(0, Equation6(20), 6)
        RecData(37) = 1
        ' Raising RecData(37) from 0.5 to 1 takes Equation3(4) from 16 to 0.
        Assert.Equal(0, Equation3(4), 6)
    End Sub

    <Fact>
    Public Sub UnitConversions()
        FloatToInt(1.5)
        ' 1069547520 is 0x3FC00000, the IEEE 754 single-precision bits of 1.5, which IntToFloat
        ' turns back into d1.
        Assert.Equal(1069547520L, i1)
        IntToFloat(i1)
        Assert.Equal(1.5, d1)
        Dim inUnits() As Double = {3, 36, 0.9144, 914.4}
        Dim shown() As String = {"3.00", "36.0", "0.914", "914"}
        For u As Integer = 1 To 4
            RecData(0) = u
            d1 = 2700
            counttounit()
            Assert.Equal(inUnits(u - 1), d1, 6)
            Assert.Equal(shown(u - 1), s1)
            unittocount()
            ' The round trip comes back as 2700.5, not 2700, so unittocount adds half a count.
            Assert.Equal(2700.5, d1, 6)
            d1 = 3
            feettounit()
            Assert.Equal(shown(u - 1), s1)
            Assert.Equal(shown(u - 1), feettounits(3))
        Next u
        RecData(0) = 0
        Assert.Equal("0", feettounits(3))
        RecData(0) = 2
        Assert.Equal("12.0", DecimalPlace(10, -12))
        Assert.Equal(1, DataParm(10), 6)
        RecData(2) = 1
        RecData(19) = 8
        RecData(29) = 1
        d1 = 120
        unittofeet()
        Assert.Equal(8, d1, 6)
        ' In unit 2, 120 becomes 10, which lands in d2 in mode 1 while d1 takes RecData(19) = 8;
        ' in mode 3, d1 gets the 10 itself.
        Assert.Equal(10, d2, 6)
        RecData(2) = 3
        d1 = 120
        unittofeet()
        Assert.Equal(10, d1, 6)
    End Sub

    <Fact>
    Public Sub NumberRanges()
        ' DecimalPoint keeps five significant digits down to 10, and three decimals below that, so
        ' 0.5 shows as "0.500".
        Assert.Equal({"12346", "1234.6", "123.46", "12.346", "1.235", "0.500"},
                     {DecimalPoint(12345.6), DecimalPoint(1234.56), DecimalPoint(123.456), DecimalPoint(12.3456), DecimalPoint(1.2345), DecimalPoint(0.5)})
        Assert.Equal({"1235", "123.457", "12.346", "1.235", "0.500", "1000"},
                     {KC_Display(1234.56), KC_Display(123.4567), KC_Display(12.3456), KC_Display(1.2345), KC_Display(0.5), KC_Display(1000)})
        KC = 1234.56
        KC_Display()
        ' Without an argument, KC_Display rounds KC itself in the same way as its text form.
        Assert.Equal(1235, KC, 6)
        KC = 12.3456
        KC_Display()
        Assert.Equal(12.346, KC, 6)
        KC = 1000
        KC_Display()
        Assert.Equal(1000, KC, 6)
        d1 = -1
        d2 = 300
        CheckNum()
        ' Out-of-range values, negative ones included, become 65535 in d1 and 255 in d2.
        Assert.Equal(65535, d1, 6)
        Assert.Equal(255, d2, 6)
        d1 = 70000
        d2 = -5
        CheckNum()
        Assert.Equal(65535, d1, 6)
        Assert.Equal(255, d2, 6)
        d1 = 100
        d2 = 10
        CheckNum()
        Assert.Equal(100, d1, 6)
        Assert.Equal(10, d2, 6)
    End Sub

End Class
