' Exchanges 8-byte frames with a USB HID device, decodes them into shared parameter arrays and
' computes distances, a 4-20mA value and tank volumes from them. GetData scans the 256-byte
' receive buffer for frames that start with 85 and end with 170 seven bytes later, copies each
' into Command1 and dispatches on its bank byte to the Mode decoders, which fill RecData, DataParm
' and LinearTable and set ComRec. SendMode goes the other way: it parses the SendData strings,
' applies the inverse scaling for the bank and sends the bytes through UsbMWriteData. Nearly every
' routine passes values through module fields such as d1, d2, i1, i2, s1–s4 and f2–f8 rather than
' arguments or return values, so a caller must read a result before the next conversion overwrites
' it. The unit code in RecData(0) and the mode in RecData(2) change how every conversion and the
' 4-20mA calculation behave.
Imports System.Drawing.Bitmap
Imports System.Drawing.Color
Imports System.Drawing.Point
Imports System.Drawing.Pen
Imports System.Drawing.Graphics
Imports System.Drawing.SolidBrush
Imports System.Drawing.Brushes
Module Module1

    ''' <summary>
    ''' Shared USB helper: every send, delay and receive-buffer access in this module goes through
    ''' this one instance.
    ''' </summary>
    Public USBCode As New HID_Test_Application.USB_func
    Public MyProductID As Int16 = 4761
    Public MyVendorID As Int16 = 2341

    Public pen2 As New Drawing.Pen(Drawing.Color.Black)
    Public pen1 As New Drawing.Pen(Drawing.Color.AntiqueWhite)

    Public brush As New Drawing.SolidBrush(Drawing.Color.Blue)
    Public brush1 As New Drawing.SolidBrush(Drawing.Color.AntiqueWhite)

    ''' <summary>
    ''' Every element is 0 when the five points below are built, and Point is a value type, so later
    ''' writes to PolyP do not move them.
    ''' </summary>
    Public PolyP(10) As Integer
    Public point1 As New Point(PolyP(0), PolyP(1))
    Public point2 As New Point(PolyP(2), PolyP(3))
    Public point3 As New Point(PolyP(4), PolyP(5))
    Public point4 As New Point(PolyP(6), PolyP(7))
    Public point5 As New Point(PolyP(8), PolyP(9))

    Public curvePoints(4) As Point
    ''' <summary>
    ''' Indices 0–3 hold the integer payload values that SendMode parses from SendData(2) to
    ''' SendData(5).
    ''' </summary>
    Public j(8) As Int32
    ''' <summary>
    ''' The frame most recently copied by GetData: index 0 is the 85 start marker, 1 the bank, 2 the
    ''' slot, 3–6 the payload and 7 the 170 end marker.
    ''' </summary>
    Public Command1(8) As Int32
    Public HidCnt As Int16 = 0
    Public SendData(6) As String
    ''' <summary>
    ''' Decoded device values, placed by bank and slot: bank 0 fills 0–15, bank 1 fills 16–29 and
    ''' bank 2 fills 30–38. RecData(0) is the unit code read by every conversion routine, and
    ''' RecData(2) is the mode that chooses the distance and 4-20mA paths.
    ''' </summary>
    Public RecData(41) As Double
    ''' <summary>
    ''' Set to 1 when the matching RecData entry has arrived. Nothing in this module clears it.
    ''' </summary>
    Public RecDataCheck(41) As Int32
    Public typeDataParm(10) As Integer
    ''' <summary>
    ''' Entries 4–8 hold bank 2 values converted to feet by unittofeet. Entry 11 keeps the
    ''' unconverted bank 2 slot 6 value, and entry 10 is written by DecimalPlace.
    ''' </summary>
    Public DataParm(16) As Double
    ''' <summary>
    ''' Column 1 is filled two rows per slot by Mode16bitLT, so slots 0–32 fit, ending at row 65.
    ''' Column 2 is filled one row per slot by Mode32bitLT.
    ''' </summary>
    Public LinearTable(65, 2) As Double
    Public KUnits() As Double = {1, 0.00000748052, 7.48052, 1000, 1}
    Public KRate() As Double = {1, 60, 3600, 86400}
    Public ParmUnits(10) As String

    Public MaxMin(10, 2) As Double

    ''' <summary>
    ''' In each row, the fifth column equals the ComRec value the decoders below set for the bank
    ''' and slot given in the third and fourth columns. For example, {8, 64, 5, 0, 60, 0} matches
    ''' Mode32bitLT, which sets ComRec = 60 + 0 for bank 5, slot 0.
    ''' </summary>
    Public Modes(,) As Integer = {{8, 80, 4, 0, 40, 0}, _
                                 {8, 79, 4, 1, 41, 0}, _
                                 {8, 78, 4, 2, 42, 0}, _
                                 {8, 77, 4, 3, 43, 0}, _
                                 {8, 76, 4, 4, 44, 0}, _
                                 {8, 75, 4, 5, 45, 0}, _
                                 {8, 74, 4, 6, 46, 0}, _
                                 {8, 73, 4, 7, 47, 0}, _
                                 {8, 72, 4, 8, 48, 0}, _
                                 {8, 71, 4, 9, 49, 0}, _
                                 {8, 70, 4, 10, 50, 0}, _
                                 {8, 69, 4, 11, 51, 0}, _
                                 {8, 68, 4, 12, 52, 0}, _
                                 {8, 67, 4, 13, 53, 0}, _
                                 {8, 66, 4, 14, 54, 0}, _
                                 {8, 65, 4, 15, 55, 0}, _
                                 {8, 64, 5, 0, 60, 0}, _
                                 {8, 63, 5, 1, 61, 0}, _
                                 {8, 62, 5, 2, 62, 0}, _
                                 {8, 61, 5, 3, 63, 0}, _
                                 {8, 60, 5, 4, 64, 0}, _
                                 {8, 59, 5, 5, 65, 0}, _
                                 {8, 58, 5, 6, 66, 0}, _
                                 {8, 57, 5, 7, 67, 0}, _
                                 {8, 56, 5, 8, 68, 0}, _
                                 {8, 55, 5, 9, 69, 0}, _
                                 {8, 54, 5, 10, 70, 0}, _
                                 {8, 53, 5, 11, 71, 0}, _
                                 {8, 52, 5, 12, 72, 0}, _
                                 {8, 51, 5, 13, 73, 0}, _
                                 {8, 50, 5, 14, 74, 0}, _
                                 {8, 49, 5, 15, 75, 0}, _
                                 {8, 48, 5, 16, 76, 0}, _
                                 {8, 47, 5, 17, 77, 0}, _
                                 {8, 46, 5, 18, 78, 0}, _
                                 {8, 45, 5, 19, 79, 0}, _
                                 {8, 44, 5, 20, 80, 0}, _
                                 {8, 43, 5, 21, 81, 0}, _
                                 {8, 42, 5, 22, 82, 0}, _
                                 {8, 41, 5, 23, 83, 0}, _
                                 {8, 40, 5, 24, 84, 0}, _
                                 {8, 39, 5, 25, 85, 0}, _
                                 {8, 38, 5, 26, 86, 0}, _
                                 {8, 37, 5, 27, 87, 0}, _
                                 {8, 36, 5, 28, 88, 0}, _
                                 {8, 35, 5, 29, 89, 0}, _
                                 {8, 34, 5, 30, 90, 0}, _
                                 {8, 33, 5, 31, 91, 0}, _
                                 {8, 32, 1, 6, 16, 0}, _
                                 {8, 31, 1, 1, 11, 0}, _
                                 {10, 47, 0, 0, 0, 0}, _
                                 {10, 46, 0, 1, 1, 0}, _
                                 {10, 45, 0, 2, 2, 0}, _
                                 {10, 44, 0, 3, 3, 0}, _
                                 {10, 43, 1, 0, 10, 0}, _
                                 {10, 42, 1, 1, 11, 0}, _
                                 {10, 41, 1, 2, 12, 0}, _
                                 {10, 40, 1, 3, 13, 0}, _
                                 {10, 39, 1, 4, 14, 0}, _
                                 {10, 38, 1, 5, 15, 0}, _
                                 {10, 37, 1, 6, 16, 0}, _
                                 {10, 36, 2, 0, 20, 0}, _
                                 {10, 35, 2, 1, 21, 0}, _
                                 {10, 28, 2, 2, 22, 0}, _
                                 {10, 29, 2, 3, 23, 0}, _
                                 {10, 34, 2, 4, 24, 0}, _
                                 {10, 33, 2, 5, 25, 0}, _
                                 {10, 32, 2, 6, 26, 0}, _
                                 {10, 31, 2, 7, 27, 0}, _
                                 {10, 30, 2, 8, 28, 0}, _
                                 {10, 0, 2, 9, 29, 0}, _
                                 {10, 0, 2, 10, 30, 0}, _
                                 {10, 0, 2, 11, 31, 0}, _
                                 {11, 0, 2, 2, 22, 0}, _
                                 {11, 0, 2, 3, 23, 0}, _
                                 {11, 10, 1, 4, 14, 0}, _
                                 {11, 0, 0, 0, 0, 0}, _
                                 {11, 0, 0, 0, 0, 0}}

    ''' <summary>
    ''' Thirty-three rows whose second column rises by 0.5 and whose third column is 1000 times the
    ''' second, followed by a final {1, 1, 1} row.
    ''' </summary>
    Public LT_Default(,) As Double = {{1, 1, 1000}, _
                                     {1, 1.5, 1500}, _
                                     {2, 2, 2000}, _
                                     {3, 2.5, 2500}, _
                                     {4, 3, 3000}, _
                                     {5, 3.5, 3500}, _
                                     {6, 4, 4000}, _
                                     {7, 4.5, 4500}, _
                                     {8, 5, 5000}, _
                                     {9, 5.5, 5500}, _
                                     {10, 6, 6000}, _
                                     {11, 6.5, 6500}, _
                                     {12, 7, 7000}, _
                                     {13, 7.5, 7500}, _
                                     {14, 8, 8000}, _
                                     {15, 8.5, 8500}, _
                                     {16, 9, 9000}, _
                                     {17, 9.5, 9500}, _
                                     {18, 10, 10000}, _
                                     {19, 10.5, 10500}, _
                                     {20, 11, 11000}, _
                                     {21, 11.5, 11500}, _
                                     {22, 12, 12000}, _
                                     {23, 12.5, 12500}, _
                                     {24, 13, 13000}, _
                                     {25, 13.5, 13500}, _
                                     {26, 14, 14000}, _
                                     {27, 14.5, 14500}, _
                                     {28, 15, 15000}, _
                                     {29, 15.5, 15500}, _
                                     {30, 16, 16000}, _
                                     {31, 16.5, 16500}, _
                                     {32, 17, 17000}, _
                                     {1, 1, 1}}

    ''' <summary>
    ''' Counts per foot, used in both directions: raw counts are divided by it to give feet, and
    ''' feet are multiplied by it to give counts. For example, 4500 counts is 5 feet.
    ''' </summary>
    Public CPF As Double = 900
    Public mpegain As Int32
    Public modeltype As Int32
    Public tempcount As Int32

    Public USBOK As Int32
    Public mGraphic As Graphics
    Public mBitMap As Bitmap

    ''' <summary>
    ''' Scratch values for the volume and equation functions. Each call overwrites the ones it uses,
    ''' and counttounit also leaves the reading in feet in f1.
    ''' </summary>
    Public f0 As Double
    Public f1 As Double
    Public f2 As Double
    Public f3 As Double
    Public f4 As Double
    Public f5 As Double
    Public f6 As Double
    Public f7 As Double
    Public f8 As Double
    Public f9 As Double
    Public f10 As Double
    Public f11 As Double
    ''' <summary>
    ''' Set only inside GetData, so the volume functions return 0 until at least one GetData pass
    ''' has run.
    ''' </summary>
    Public PI As Double
    Public vc As Double
    Public VT As Double

    ''' <summary>
    ''' Must be assigned before Receive1 is called, because Receive1 reaches Timer1 through it.
    ''' </summary>
    Public frmMy As Form1
    ''' <summary>
    ''' Builds a 9-byte report: byte 0 is 0, byte 1 is 8 and bytes 2–8 are the seven arguments.
    ''' Write frames pass bank, slot, four data bytes and 170. Bank 6 commands put 170 in the third
    ''' data position and zeros after it. Arguments outside 0–255 cannot be passed as Byte.
    ''' </summary>
    Public Sub UsbMWriteData(ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, ByVal b6 As Byte, ByVal b7 As Byte)
        Dim bData(8) As Byte

        bData(0) = 0
        bData(1) = 8
        bData(2) = b1
        bData(3) = b2
        bData(4) = b3
        bData(5) = b4
        bData(6) = b5
        bData(7) = b6
        bData(8) = b7
        USBCode.USB_send(bData)

    End Sub

    ''' <summary>
    ''' Waits 100 ms, then toggles Timer1 off and on, which restarts the timer's interval from zero.
    ''' </summary>
    Public Sub Receive1()
        USBCode.DelayMilSec(100)
        frmMy.Timer1.Enabled = False
        frmMy.Timer1.Enabled = True
    End Sub

    Public FTTV As Double
    ''' <summary>
    ''' Shared in/out registers: d1 carries the value into and out of the conversion routines, i1
    ''' holds FloatToInt's packed word and i2 the 32-bit word assembled from a frame. s1 holds the
    ''' last rounded display text, s2 the distance text used by mACal, and s3 the unrounded text.
    ''' </summary>
    Public d1 As Double
    Public d2 As Double
    Public d3 As Double
    Public d4 As Double
    Public i1 As Int64
    Public i2 As Int64
    Public i3 As Int64
    Public i4 As Int64
    Public s1 As String
    Public s2 As String
    Public s3 As String
    Public s4 As String  ' For KC Redisplay

    ''' <summary>
    ''' Set from frame byte 3 less 100, so a byte of 125 gives 25.
    ''' </summary>
    Public TempV As Int32
    ''' <summary>
    ''' First-channel reading: DistRaw is the count, DistM the value in display units and DistS the
    ''' parsed s2 text. The 2nd fields hold the same for the second channel.
    ''' </summary>
    Public DistM As Double
    Public DistS As Double
    Public DistRaw As Double
    Public DistV As Double

    Public DistM2nd As Double
    Public DistS2nd As Double
    Public DistRaw2nd As Double
    Public DistV2nd As Double

    Public VolFlow As Double
    Public VolFlowTotal As Double
    ''' <summary>
    ''' Copies of RecData(19) and RecData(29) in feet, set when bank 1 slots 1 and 6 arrive.
    ''' </summary>
    Public ZeroDistance As Double
    Public FullDistance As Double

    Public unitslast As Int32
    Public autosen As Int32
    Public volume As Int32
    Public DecDistVol As Int32

    Public FirstTime As Int16 = 0
    Public Refresh1 As Int16

    Public RecFlag As Int16
    Public RecCount As Int16
    Public RecCountSave As Int16
    Public CommPoint As Int32
    ''' <summary>
    ''' Written both by GetData for each received frame and by SendMode for each command, so the two
    ''' must not interleave.
    ''' </summary>
    Public Bank As Int32
    Public Slot As Int32
    Public SendFlg As Int32
    Public RecFlg As Int32

    Public TestMod As Int32
    Public Testgetdata As Int32
    ''' <summary>
    ''' Set to 1 by GetData when the latest first-channel count equals the fail-safe count. mACal
    ''' then replaces the displayed output.
    ''' </summary>
    Public FailSafeHold As Int32
    Public FailSafeHold2nd As Int32

    Public CheckData As Int16
    Public USB As Int16
    Public UpdatePanel As Int32
    Public UpdatePanelSave As Int32

    ''' <summary>
    ''' GetData calls mACal only while this is 0, and mACal calculates a new output only while it is
    ''' at most 0.
    ''' </summary>
    Public UpdateCount As Int32
    Public SaveCount As Int32
    Public TempComp As Int32
    Public TempCF As Int32
    Public DataReceived As Int32
    Public Equation As Int32
    Public ViewAll As Int32

    Public TotalNon As Int32

    Public flowString As String
    Public KC As Double
    Public KCF As Double

    ''' <summary>
    ''' Last computed output, latched by mACal while the distance text is below the zero distance.
    ''' It is shown when fail safe occurs and RecData(14) is 0.
    ''' </summary>
    Public Hold420 As Double

    Public Save420 As String
    Public Save4202nd As String

    Public TestReset4 As Double
    Public TestReset20 As Double

    ''' <summary>
    ''' Code of the last decoded frame: the slot for bank 0, 10 + slot for bank 1, 20 + slot for
    ''' bank 2, 40 + slot for bank 4 and 60 + slot for bank 5.
    ''' </summary>
    Public ComRec As Int32
    Public ComSent As Int32
    Public ComCount As Int32
    Public ComRecCheck As Int32
    Public ComRecValue As Int32

    Public UnitUpdate As Int32

    ''' <summary>
    ''' Rebuilds a double in d1 from a 32-bit single-precision bit pattern. The bits above the
    ''' 23-bit mantissa give the biased exponent, the mantissa gets its implicit leading 1, and the
    ''' result is scaled. Example: 1092616192 / 2^23 = 130.25, so the exponent part is 130 and man =
    ''' 2097152. That gives m = 1.25, e = 3 and d1 = 10. An all-zero word gives 2^-127, not 0.
    ''' </summary>
    Public Sub IntToFloat(ByVal ival As Int64)
        Dim m As Double
        Dim e As Double
        Dim sign As Int64
        Dim man As Int64
        ' With the top bit clear, this holds the 8-bit biased exponent.
        sign = Fix(ival / (2 ^ 23))
        man = ival - sign * (2 ^ 23)
        m = 1 + man / (2 ^ 23)
        e = sign - 127
        d1 = m * 2 ^ e


    End Sub

    ''' <summary>
    ''' Packs a positive double into the single-precision bit layout in i1, the inverse of
    ''' IntToFloat. The loops find e such that fval / 2^e lies in [1, 2). For 10, d2 halves to 5,
    ''' 2.5 and then 1.25, giving e = 3. Then m = 1.25, man = 2097152, expo = 130 and i1 =
    ''' 1092616192.
    ''' </summary>
    Public Sub FloatToInt(ByVal fval As Double)
        Dim m As Double
        Dim e As Double
        Dim expo As Int64
        Dim man As Int64
        d2 = fval
        ' Starting e at 1 means an input already in [1, 2) leaves the first loop with e = 0. For
        ' example, 1 doubles once to 2 and stops.
        If d2 < 2 Then
            e = 1
            Do
                d2 = d2 * 2
                e = e - 1

            Loop While d2 < 2 And e > -100
        Else
            e = 0
            Do
                d2 = d2 / 2
                e = e + 1

            Loop While d2 >= 2 And e < 100

        End If
        m = fval / (2 ^ e)

        ' Fix truncates the fraction to 23 bits instead of rounding it.
        man = Fix((m - 1) * 2 ^ 23)

        expo = e + 127

        i1 = man + expo * (2 ^ 23)

    End Sub


    Public Sub GetData()
        Dim I, Q, x As Int16
        Dim k As Int16
        Dim dp As Int16

        x = 0
        PI = 3.14159265
        I = 0
        Do
            ' Position of the end marker, wrapped so that a frame starting at 252 ends at 3.
            k = (I + 7) And 255
            If USBCode.CommData(I) = 85 Then
                If USBCode.CommData(k) = 170 Then
                    For Q = 0 To 7
                        dp = (I + Q) And 255
                        Command1(Q) = USBCode.CommData(dp)


                        ' Clearing the copied bytes removes the start marker, so the same frame is
                        ' not decoded again on the next pass.
                        USBCode.CommData(dp) = 0

                    Next Q

                    Testgetdata = Testgetdata + 1

                    RecCountSave = RecCount
                    RecCount = 1

                    ' Byte 1 selects the decoder and byte 2 the slot within it. Frames for bank 3
                    ' and banks above 6 are copied but not decoded.
                    Bank = Command1(1)
                    Slot = Command1(2)

                    If Bank = 0 Then
                        Mode8bit()
                    End If
                    If Bank = 1 Then
                        Mode16bit()
                    End If
                    If Bank = 2 Then
                        Mode32bit()
                    End If
                    If Bank = 4 Then
                        Mode16bitLT()
                    End If
                    If Bank = 5 Then
                        Mode32bitLT()
                    End If
                    ' Bank 6 slot 1 means different things by model. Unless modeltype is 1, it is
                    ' a 32-bit float giving KC. For modeltype 1 it is the second channel's 16-bit
                    ' count in bytes 3–4.
                    If Bank = 6 Then
                        If Slot = 1 Then
                            If modeltype <> 1 Then
                                ' Big-endian 32-bit word from payload bytes 3–6.
                                i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
                                IntToFloat(i2)
                                s1 = Format(d1, "0000000")
                                DistV = d1
                                ' Values below 1 give KC = 0. Larger values are rounded to whole
                                ' numbers by "####", so 1234.6 gives 1235.
                                If d1 < 1 Then
                                    KC = 0
                                Else
                                    KC = Double.Parse(Format(d1, "####"))
                                End If
                                s4 = KC.ToString
                                vc = d1
                                DistV = d1
                            Else
                                ' Second-channel count is big-endian in bytes 3–4 here, unlike
                                ' slot 4 of bank 6, which uses bytes 5–6.
                                DistRaw2nd = 256 * Command1(3) + Command1(4)
                                d1 = DistRaw2nd
                                ' Converts d1 from counts to display units and leaves the rounded
                                ' text in s1 and the unrounded text in s3.
                                counttounit()
                                DistM2nd = d1
                                FailSafeHold2nd = 0
                                ' In mode 1 the distance text is the reading itself. Otherwise it
                                ' is the zero distance less the reading: zero 10 ft, unit 1 and
                                ' reading "3.00" give "7.00", with DataParm(10) = 7.
                                If RecData(2) = 1 Then
                                    s2 = s1
                                    ' RecData(19) is the zero distance in feet. Times CPF counts
                                    ' per foot plus one gives the raw count that marks fail safe,
                                    ' e.g. 10 ft gives 9001.
                                    If DistRaw2nd = Int(RecData(19)) * CPF + 1 Then
                                        FailSafeHold2nd = 1
                                    End If
                                Else
                                    ' Outside mode 1, a raw count of exactly 1 marks fail safe.
                                    If DistRaw2nd = 1 Then
                                        FailSafeHold2nd = 1
                                    End If
                                    s2 = DecimalPlace(10, feettounits(RecData(19)) - s1)
                                End If

                                DistS2nd = Double.Parse(s2)
                                If UpdateCount = 0 Then
                                    mACal(1)
                                End If

                            End If

                        End If
                    End If

                    If Bank = 6 Then
                        If Slot = 0 Then
                            ' Slot 0 layout: byte 3 is offset by 100, the low four bits of byte 4
                            ' go to autosen, and bytes 5–6 are the first-channel count.
                            d1 = Command1(3)
                            TempV = d1 - 100
                            d1 = Command1(4) And 15
                            autosen = d1
                            DistRaw = 256 * Command1(5) + Command1(6)
                            d1 = DistRaw
                            counttounit()
                            DistM = d1


                            FailSafeHold = 0

                            If RecData(2) = 1 Then
                                s2 = s1

                                If DistRaw = Int(RecData(19)) * CPF + 1 Then FailSafeHold = 1
                            Else
                                If DistRaw = 1 Then FailSafeHold = 1
                                s2 = DecimalPlace(10, feettounits(RecData(19)) - s1)
                            End If
                            DistS = Double.Parse(s2)

                            If UpdateCount = 0 Then
                                mACal(0)
                            End If
                        End If

                        ' Second-channel reading for models whose slot 1 carries KC, with the
                        ' count in bytes 5–6.
                        If Slot = 4 Then
                            DistRaw2nd = 256 * Command1(5) + Command1(6)
                            d1 = DistRaw2nd
                            counttounit()
                            DistM2nd = d1

                            FailSafeHold2nd = 0
                            If RecData(2) = 1 Then
                                s2 = s1

                                If DistRaw2nd = Int(RecData(19)) * CPF + 1 Then FailSafeHold2nd = 1
                            Else
                                If DistRaw2nd = 1 Then FailSafeHold2nd = 1
                                s2 = DecimalPlace(10, feettounits(RecData(19)) - s1)
                            End If
                            DistS2nd = Double.Parse(s2)

                            If UpdateCount = 0 Then
                                mACal(1)
                            End If

                        End If

                    End If


                End If


            End If
            x = x + 1
            I = I + 1

            If I > 255 Then
                I = 0
            End If

        Loop While x <= 255


    End Sub
    Public Sub ModeExtra()

    End Sub
    ''' <summary>
    ''' Each slot stores its four payload bytes unscaled in RecData(4 × slot) to RecData(4 × slot +
    ''' 3) and sets DataReceived and ComRec to the slot.
    ''' </summary>
    Public Sub Mode8bit()
        If Slot = 0 Then
            s1 = Convert.ToString(Command1(3))
            ' The high bit of the unit byte flags modeltype 1 and is removed: 131 gives modeltype
            ' 1 and unit code 3. Once modeltype is 1, a later byte without the flag does not reset
            ' it.
            If Int32.Parse(s1) > 127 Then
                modeltype = 1
                RecData(0) = Int32.Parse(s1) - 128
            Else
                If modeltype <> 1 Then
                    modeltype = 0
                End If
                RecData(0) = Double.Parse(s1)
            End If
            RecDataCheck(0) = 1
            s1 = Convert.ToString(Command1(4))
            RecData(1) = Double.Parse(s1)
            RecDataCheck(1) = 1
            s1 = Convert.ToString(Command1(5))
            RecData(2) = Double.Parse(s1)
            RecDataCheck(2) = 1
            s1 = Convert.ToString(Command1(6))
            RecData(3) = Double.Parse(s1)
            RecDataCheck(3) = 1


            DataReceived = 0
            ComRec = 0
        End If

        If Slot = 1 Then
            s1 = Convert.ToString(Command1(3))
            RecData(4) = Double.Parse(s1)
            RecDataCheck(4) = 1
            s1 = Convert.ToString(Command1(4))
            RecData(5) = Double.Parse(s1)
            RecDataCheck(5) = 1
            s1 = Convert.ToString(Command1(5))
            RecData(6) = Double.Parse(s1)
            RecDataCheck(6) = 1
            s1 = Convert.ToString(Command1(6))
            RecData(7) = Double.Parse(s1)
            RecDataCheck(7) = 1
            DataReceived = 1
            ComRec = 1
        End If
        If Slot = 2 Then
            s1 = Convert.ToString(Command1(3))
            RecData(8) = Double.Parse(s1)
            RecDataCheck(8) = 1
            s1 = Convert.ToString(Command1(4))
            RecData(9) = Double.Parse(s1)
            RecDataCheck(9) = 1
            s1 = Convert.ToString(Command1(5))
            RecData(10) = Double.Parse(s1)
            RecDataCheck(10) = 1
            s1 = Convert.ToString(Command1(6))
            RecData(11) = Double.Parse(s1)
            RecDataCheck(11) = 1
            DataReceived = 2
            ComRec = 2
        End If
        If Slot = 3 Then
            s1 = Convert.ToString(Command1(3))
            RecData(12) = Double.Parse(s1)
            RecDataCheck(12) = 1
            s1 = Convert.ToString(Command1(4))
            RecData(13) = Double.Parse(s1)
            RecDataCheck(13) = 1
            s1 = Convert.ToString(Command1(5))
            RecData(14) = Double.Parse(s1)
            RecDataCheck(14) = 1
            s1 = Convert.ToString(Command1(6))
            RecData(15) = Double.Parse(s1)
            RecDataCheck(15) = 1
            DataReceived = 3
            ComRec = 3
        End If
    End Sub

    ''' <summary>
    ''' Each slot carries two big-endian 16-bit words, from bytes 3–4 and 5–6, stored at RecData(16
    ''' + 2 × slot) and the next index. The scaling depends on the slot, and SendMode's bank 1
    ''' branch applies the inverse. ComRec becomes 10 + slot.
    ''' </summary>
    Public Sub Mode16bit()
        If Slot = 0 Then
            d1 = 256 * Command1(3) + Command1(4)
            ' Scaled by 1/1000, so 2500 gives 2.5.
            d1 = d1 / 1000

            RecData(16) = d1

            RecDataCheck(16) = 1
            d1 = 256 * Command1(5) + Command1(6)
            ' This word is offset by 3 × CPF = 2700 counts before conversion to feet, so 3600
            ' gives 1 and 0 gives -3.
            d1 = d1 - 3 * CPF
            d1 = d1 / CPF
            RecData(17) = d1
            RecDataCheck(17) = 1
            DataReceived = 10
            ComRec = 10
        End If

        If Slot = 1 Then
            d1 = 256 * Command1(3) + Command1(4)
            ' Both words are feet. RecData(19), the second word, is the zero distance used by the
            ' fail-safe checks, unittofeet and mACal.
            d1 = d1 / CPF
            RecData(18) = d1
            RecDataCheck(18) = 1
            d1 = 256 * Command1(5) + Command1(6)
            d1 = d1 / CPF
            RecData(19) = d1
            RecDataCheck(19) = 1
            ZeroDistance = d1
            DataReceived = 11
            ComRec = 11
        End If


        If Slot = 2 Then
            d1 = 256 * Command1(3) + Command1(4)
            d1 = d1 / CPF
            RecData(20) = d1
            RecDataCheck(20) = 1
            d1 = 256 * Command1(5) + Command1(6)
            d1 = d1 / CPF
            RecData(21) = d1
            RecDataCheck(21) = 1
            DataReceived = 12
            ComRec = 12
        End If

        If Slot = 3 Then
            d1 = 256 * Command1(3) + Command1(4)
            ' Scaled by 1/100, so 2000 gives 20. These become the lower and upper output limits in
            ' mACal.
            d1 = d1 / 100

            RecData(22) = d1
            RecDataCheck(22) = 1
            d1 = 256 * Command1(5) + Command1(6)
            d1 = d1 / 100
            RecData(23) = d1
            RecDataCheck(23) = 1
            DataReceived = 13
            ComRec = 13
        End If
        If Slot = 4 Then
            ' Slots 4 and 5 store both words unscaled.
            d1 = 256 * Command1(3) + Command1(4)
            RecData(24) = d1
            RecDataCheck(24) = 1
            d1 = 256 * Command1(5) + Command1(6)
            RecData(25) = d1
            RecDataCheck(25) = 1
            DataReceived = 14
            ComRec = 14
        End If

        If Slot = 5 Then
            d1 = 256 * Command1(3) + Command1(4)
            RecData(26) = d1
            RecDataCheck(26) = 1
            d1 = 256 * Command1(5) + Command1(6)
            RecData(27) = d1
            RecDataCheck(27) = 1
            DataReceived = 15
            ComRec = 15
        End If
        If Slot = 6 Then
            ' Slot 6 splits its first word: byte 3 goes to mpegain and byte 4 to RecData(28). The
            ' second word, in feet, is the lower limit used by unittofeet and the minimum input in
            ' mACal.
            d1 = 256 * Command1(3) + Command1(4)
            mpegain = Command1(3)
            RecData(28) = Command1(4)
            RecDataCheck(28) = 1
            d1 = 256 * Command1(5) + Command1(6)
            d1 = d1 / CPF
            RecData(29) = d1
            RecDataCheck(29) = 1
            FullDistance = d1

            DataReceived = 16
            ComRec = 16
        End If
    End Sub
    ''' <summary>
    ''' Each slot carries one single-precision float, stored at RecData(30 + slot), with ComRec = 20
    ''' + slot. Slots 4–8 also store a copy in DataParm(slot), converted to feet and clamped by
    ''' unittofeet. Slot 6 also keeps the unconverted value in DataParm(11) for the Equation
    ''' functions.
    ''' </summary>
    Public Sub Mode32bit()
        If Slot = 0 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            ' Values below 0.01 become 0 for slots 0 and 1, which mACal uses as its span and zero
            ' points.
            If d1 < 0.01 Then
                d1 = 0
            End If
            RecData(30) = d1
            RecDataCheck(30) = 1

            DataReceived = 20
            ComRec = 20


        End If

        If Slot = 1 Then

            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            If d1 < 0.01 Then
                d1 = 0
            End If
            RecData(31) = d1
            RecDataCheck(31) = 1

            DataReceived = 21
            ComRec = 21

        End If
        If Slot = 2 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(32) = d1
            RecDataCheck(32) = 1

            DataReceived = 22

            ComRec = 22

        End If
        If Slot = 3 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(33) = d1
            RecDataCheck(33) = 1

            DataReceived = 23

            ComRec = 23
        End If
        If Slot = 4 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(34) = d1
            RecDataCheck(34) = 1

            DataParm(4) = d1
            DataReceived = 24

            ComRec = 24
            ' Converts d1 from display units to feet and, for modes below 3, clamps it between
            ' RecData(29) and RecData(19). With unit 2, a value of 24 gives 2.
            unittofeet()

            DataParm(4) = d1
        End If


        If Slot = 5 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(35) = d1
            RecDataCheck(35) = 1

            DataParm(5) = d1

            DataReceived = 25

            ComRec = 25
            unittofeet()

            DataParm(5) = d1
        End If
        If Slot = 6 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)
            RecData(36) = d1
            RecDataCheck(36) = 1


            DataParm(6) = d1
            DataParm(11) = d1
            DataReceived = 26
            ComRec = 26
            unittofeet()
            DataParm(6) = d1

        End If


        If Slot = 7 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(37) = d1
            RecDataCheck(37) = 1

            DataParm(7) = d1

            DataReceived = 27
            ComRec = 27
            unittofeet()

            DataParm(7) = d1
        End If

        If Slot = 8 Then
            i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
            IntToFloat(i2)

            RecData(38) = d1
            RecDataCheck(38) = 1

            DataParm(8) = d1

            DataReceived = 28

            ComRec = 28
            unittofeet()


            DataParm(8) = d1
        End If


    End Sub
    ''' <summary>
    ''' Slot k fills LinearTable rows 2k and 2k + 1 in column 1. Each count is divided by CPF and
    ''' rounded to two decimals by formatting and parsing, so 1350 gives 1.50. DataReceived is left
    ''' unchanged.
    ''' </summary>
    Public Sub Mode16bitLT()
        Dim kl As Int32
        kl = Slot * 2
        d1 = 256 * Command1(3) + Command1(4)
        d2 = d1
        d1 = d1 / CPF
        s1 = Format(d1, "0.00")
        LinearTable(kl, 1) = Double.Parse(s1)
        d1 = 256 * Command1(5) + Command1(6)
        d2 = d1
        d1 = d1 / CPF
        s1 = Format(d1, "0.00")
        LinearTable(kl + 1, 1) = Double.Parse(s1)
        ComRec = 40 + Slot
    End Sub

    ''' <summary>
    ''' Row number equals the slot, so slots 0–65 fit. Values under 0.01 are stored as 0, and ComRec
    ''' becomes 60 + slot.
    ''' </summary>
    Public Sub Mode32bitLT()
        i2 = 2 ^ 24 * Command1(3) + 2 ^ 16 * Command1(4) + 256 * Command1(5) + Command1(6)
        IntToFloat(i2)

        If d1 < 0.01 Then
            d1 = 0
        End If
        LinearTable(Slot, 2) = d1
        DataReceived = 20
        ComRec = 60 + Slot
    End Sub
    ''' <summary>
    ''' Divides the count in d1 by CPF to get feet, then scales for the unit code: 1 keeps feet, and
    ''' 2, 3 and 4 multiply by 12, 0.3048 and 304.8 for inches, metres and millimetres. For example,
    ''' 4500 counts with unit 3 gives 1.524 and s1 = "1.524". Any other code leaves d1 in feet and
    ''' does not change s1 or s3.
    ''' </summary>
    Public Sub counttounit()
        d1 = d1 / CPF
        f1 = d1
        If RecData(0) = 1 Then

            s3 = d1.ToString
            s1 = Format(d1, "0.00")
        End If
        If RecData(0) = 2 Then
            d1 = d1 * 12

            s3 = d1.ToString
            s1 = Format(d1, "0.0")
        End If
        If RecData(0) = 3 Then
            d1 = d1 * 0.3048

            s3 = d1.ToString
            s1 = Format(d1, "0.000")
        End If
        If RecData(0) = 4 Then
            d1 = d1 * 304.8

            s3 = d1.ToString
            s1 = Format(d1, "0")
        End If

    End Sub
    ''' <summary>
    ''' Inverse of counttounit: display units back to feet, then to counts. Adding 0.5 lets a later
    ''' truncation round to the nearest count: 1.524 with unit 3 gives 4500.5.
    ''' </summary>
    Public Sub unittocount()
        If RecData(0) = 2 Then
            d1 = d1 / 12
        End If
        If RecData(0) = 3 Then
            d1 = d1 / 0.3048
        End If
        If RecData(0) = 4 Then
            d1 = d1 / 304.8

        End If
        d1 = d1 * CPF
        d1 = d1 + 0.5
    End Sub
    ''' <summary>
    ''' Same unit scaling as counttounit, but d1 is already in feet and s3 is not touched.
    ''' </summary>
    Public Sub feettounit()
        If RecData(0) = 1 Then

            s1 = Format(d1, "0.00")
        End If
        If RecData(0) = 2 Then
            d1 = d1 * 12

            s1 = Format(d1, "0.0")
        End If
        If RecData(0) = 3 Then
            d1 = d1 * 0.3048

            s1 = Format(d1, "0.000")
        End If
        If RecData(0) = 4 Then
            d1 = d1 * 304.8

            s1 = Format(d1, "0")
        End If

    End Sub
    ''' <summary>
    ''' Returns feet formatted in the display unit without changing any module field: 10 ft with
    ''' unit 2 gives "120.0". An unknown unit code returns "0".
    ''' </summary>
    Public Function feettounits(ByVal dd As Double) As String
        Dim ss As String = "0"
        If RecData(0) = 1 Then
            ss = Format(dd, "0.00")
        End If


        If RecData(0) = 2 Then
            dd = dd * 12

            ss = Format(dd, "0.0")
        End If
        If RecData(0) = 3 Then
            dd = dd * 0.3048

            ss = Format(dd, "0.000")
        End If
        If RecData(0) = 4 Then
            dd = dd * 304.8

            ss = Format(dd, "0")
        End If
        Return ss
    End Function
    ''' <summary>
    ''' Drops the sign, formats d by unit and stores the value converted back to feet in
    ''' DataParm(x). For example, -36 with unit 2 returns "36.0" and stores 3. An unknown unit code
    ''' returns "0" and leaves DataParm unchanged.
    ''' </summary>
    Public Function DecimalPlace(ByVal x As Integer, ByVal d As Double) As String
        Dim st As String = "0"
        If d < 0 Then
            d = d * -1
        End If

        If RecData(0) = 1 Then
            st = Format(d, "0.00")
            DataParm(x) = d
        End If

        If RecData(0) = 2 Then
            st = Format(d, "0.0")
            DataParm(x) = d / 12

        End If
        If RecData(0) = 3 Then
            st = Format(d, "0.000")
            DataParm(x) = d / 0.3048

        End If
        If RecData(0) = 4 Then
            st = Format(d, "0")
            DataParm(x) = d / 304.8

        End If
        Return st
    End Function
    ''' <summary>
    ''' d2 keeps the converted but unclamped feet value. Only modes below 3 clamp to
    ''' RecData(29)..RecData(19), so 0.5 ft with a lower limit of 1 becomes 1.
    ''' </summary>
    Public Sub unittofeet()
        If RecData(0) = 2 Then
            d1 = d1 / 12
        End If
        If RecData(0) = 3 Then
            d1 = d1 / 0.3048
        End If
        If RecData(0) = 4 Then
            d1 = d1 / 304.8

        End If
        d2 = d1
        If RecData(2) < 3 Then
            If d1 < RecData(29) Then
                d1 = RecData(29)
            End If
            If d1 > RecData(19) Then
                d1 = RecData(19)
            End If
        End If
    End Sub


    Public Sub Shutdown()
        USBCode.Shutdown()

    End Sub
    ''' <summary>
    ''' Val reads the leading number of each SendData string, and text without one gives 0.
    ''' SendData(0) and SendData(1) give bank and slot, and SendData(2) to SendData(5) are the
    ''' payload. Each bank branch encodes the payload the way the matching receive decoder expects
    ''' it and sends it with 170 as the last byte.
    ''' </summary>
    Public Sub SendMode()
        Bank = Fix(Val(SendData(0)))
        Slot = Fix(Val(SendData(1)))
        j(0) = Fix(Val(SendData(2)))
        j(1) = Fix(Val(SendData(3)))
        j(2) = Fix(Val(SendData(4)))
        j(3) = Fix(Val(SendData(5)))
        Dim SendDataHex1, SendDataHex2 As Int32
        Dim SendDataHex3, SendDataHex4 As Int32
        Dim SDH1, SDH2, SDH3, SDH4 As Int32
        SDH1 = j(0)
        SDH2 = j(1)
        SDH3 = j(2)
        SDH4 = j(3)

        If Bank = 0 Then
            ' Bank 0 sends the four values as raw bytes, so each must already be within 0–255.
            UsbMWriteData(0, Slot, j(0), j(1), j(2), j(3), 170)
        End If
        If Bank = 1 Then
            SDH1 = Fix(Val(SendData(2)))
            SDH2 = Fix(Val(SendData(3)))
            ' Inverse of Mode16bit slot 0: "2.5" gives 2500, and "1" gives 900 + 2700 = 3600.
            If Slot = 0 Then
                SDH1 = Fix(Val(SendData(2)) * 1000)
                SDH2 = Fix(Val(SendData(3)) * CPF)
                SDH2 = Fix(SDH2 + 3 * CPF)
            End If
            If Slot = 1 Or Slot = 2 Then
                SDH1 = Fix(Val(SendData(2)) * CPF)
                SDH2 = Fix(Val(SendData(3)) * CPF)
            End If
            If Slot = 3 Then
                SDH1 = Fix(Val(SendData(2)) * 100)
                SDH2 = Fix(Val(SendData(3)) * 100)
            End If
            ' Only the second word is scaled for slot 6. The first word goes out as entered, so
            ' its high byte lands where the decoder reads mpegain.
            If Slot = 6 Then
                SDH2 = Fix(Val(SendData(3)) * CPF)
            End If

            ' Splits each word into high and low bytes: 3600 gives 14 and 16.
            SendDataHex1 = SDH1 \ 256
            SendDataHex2 = SDH1 - (SendDataHex1 * 256)
            SendDataHex3 = SDH2 \ 256
            SendDataHex4 = SDH2 - (SendDataHex3 * 256)
            ' A word above 65535 makes its high byte exceed 255, and then nothing is sent.
            If SendDataHex1 > 255 Or SendDataHex2 > 255 Or SendDataHex3 > 255 Or SendDataHex4 > 255 Then
                Exit Sub
            End If

            UsbMWriteData(1, Slot, SendDataHex1, SendDataHex2, SendDataHex3, SendDataHex4, 170)
        End If
        If Bank = 2 Then

            ' Sends the value as a big-endian single-precision bit pattern: 10 packs to 1092616192
            ' and goes out as 65, 32, 0, 0.
            d1 = Val(SendData(2))
            FloatToInt(d1)

            i2 = i1 \ 2 ^ 24
            SendDataHex1 = i2
            i1 = i1 - i2 * (2 ^ 24)


            i2 = i1 \ 2 ^ 16
            SendDataHex2 = i2
            i1 = i1 - i2 * (2 ^ 16)


            i2 = i1 \ 2 ^ 8
            SendDataHex3 = i2
            i1 = i1 - i2 * (2 ^ 8)


            SendDataHex4 = i1
            UsbMWriteData(2, Slot, SendDataHex1, SendDataHex2, SendDataHex3, SendDataHex4, 170)

        End If
        If Bank = 4 Then
            ' Both values are multiplied by CPF into two 16-bit words, the inverse of Mode16bitLT.
            ' Words above 65535 are not sent.
            j(0) = Fix(Val(SendData(2)) * CPF)
            j(1) = Fix(Val(SendData(3)) * CPF)
            SendDataHex1 = j(0) \ 256
            SendDataHex2 = j(0) - (SendDataHex1 * 256)
            SendDataHex3 = j(1) \ 256
            SendDataHex4 = j(1) - (SendDataHex3 * 256)
            If SendDataHex1 > 255 Or SendDataHex2 > 255 Or SendDataHex3 > 255 Or SendDataHex4 > 255 Then Exit Sub
            UsbMWriteData(4, Slot, SendDataHex1, SendDataHex2, SendDataHex3, SendDataHex4, 170)

        End If

        If Bank = 5 Then

            ' Same float encoding as bank 2, read back by Mode32bitLT into LinearTable column 2.
            d1 = Val(SendData(2))
            FloatToInt(d1)

            i2 = i1 \ 2 ^ 24
            SendDataHex1 = i2
            i1 = i1 - i2 * (2 ^ 24)


            i2 = i1 \ 2 ^ 16
            SendDataHex2 = i2
            i1 = i1 - i2 * (2 ^ 16)


            i2 = i1 \ 2 ^ 8
            SendDataHex3 = i2
            i1 = i1 - i2 * (2 ^ 8)


            SendDataHex4 = i1
            UsbMWriteData(5, Slot, SendDataHex1, SendDataHex2, SendDataHex3, SendDataHex4, 170)

        End If
        ' For slots 2–5 a frame goes out only when the first value is 12345. It carries 170 as its
        ' first data byte and zeros after it, and any other value sends nothing.
        If Bank = 6 Then
            If Slot = 2 Then
                If j(0) = 12345 Then
                    UsbMWriteData(6, 2, 170, 0, 0, 0, 0)
                End If
            End If
            If Slot = 3 Then
                If j(0) = 12345 Then
                    UsbMWriteData(6, 3, 170, 0, 0, 0, 0)
                End If
            End If

            If Slot = 4 Then
                If j(0) = 12345 Then
                    UsbMWriteData(6, 4, 170, 0, 0, 0, 0)
                End If
            End If

            If Slot = 5 Then
                If j(0) = 12345 Then
                    UsbMWriteData(6, 5, 170, 0, 0, 0, 0)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Clamps d1 into 0–65535 and d2 into 0–255. Negative inputs become the maximum rather than 0.
    ''' </summary>
    Public Sub CheckNum()
        If d1 < 0 Then
            d1 = 65535
        End If

        If d1 > 65535 Then
            d1 = 65535
        End If
        If d2 < 0 Then
            d2 = 255
        End If
        If d2 > 255 Then
            d2 = 255
        End If

    End Sub

    ''' <summary>
    ''' Rounds KC to fewer decimals as its magnitude grows: whole numbers from 1000 up and three
    ''' decimals below.
    ''' </summary>
    Public Sub KC_Display()
        Dim r As String = "0"
        If KC >= 1000 Then
            r = Format(KC, "######")
        End If
        If KC < 1000 And KC >= 100 Then
            r = Format(KC, "###.000")
        End If


        If KC < 100 And KC >= 10 Then
            r = Format(KC, "##.000")
        End If


        If KC < 10 And KC >= 1 Then
            r = Format(KC, "##.000")
        End If
        If KC < 1 Then
            r = Format(KC, "0.000")

        End If

        ' KC keeps only the rounded value, so 123.45678 becomes 123.457 and 1234.5 becomes 1235.
        KC = Double.Parse(r)
    End Sub


    ''' <summary>
    ''' Same rounding rule as the KC_Display sub, but returns text and leaves KC and dd unchanged:
    ''' 0.12345 gives "0.123". Negative values take the below-1 branch.
    ''' </summary>
    Public Function KC_Display(ByVal dd As Double) As String
        Dim sk As String = "0"
        If dd >= 1000 Then
            sk = Format(dd, "######")
        End If
        If dd < 1000 And dd >= 100 Then
            sk = Format(dd, "###.000")
        End If
        If dd < 100 And dd >= 10 Then
            sk = Format(dd, "##.000")
        End If
        If dd < 10 And dd >= 1 Then
            sk = Format(dd, "##.000")
        End If
        If dd < 1 Then
            sk = Format(dd, "0.000")

        End If

        Return sk
    End Function

    ''' <summary>
    ''' Gives fewer decimals as the value grows: 12345.6 gives "12346", 1234.56 gives "1234.6",
    ''' 123.456 gives "123.46" and 12.3456 gives "12.346".
    ''' </summary>
    Public Function DecimalPoint(ByVal DPV As Double) As String
        Dim DP As String = "0"
        If DPV >= 10000 Then
            DP = Format(DPV, "#####")
        End If
        If DPV < 10000 And DPV >= 1000 Then
            DP = Format(DPV, "####.0")
        End If

        If DPV < 1000 And DPV >= 100 Then
            DP = Format(DPV, "###.00")
        End If
        If DPV < 100 And DPV >= 10 Then
            DP = Format(DPV, "##.000")
        End If

        If DPV < 10 And DPV >= 1 Then
            DP = Format(DPV, "##.000")
        End If

        If DPV < 1 Then
            DP = Format(DPV, "0.000")

        End If

        Return DP

    End Function

    ''' <summary>
    ''' Maps the current reading onto the output range RecData(22)..RecData(23) using the points
    ''' RecData(31) (FSzero) and RecData(30) (FSspan). The input is chosen by mode: s2 for mode 1,
    ''' s3 for modes 2 and 6, and s4 for modes 3–5. The text goes to Save420 when mt is 0 and to
    ''' Save4202nd otherwise. VB converts the string inputs to numbers implicitly in each comparison
    ''' and subtraction.
    ''' </summary>
    Public Sub mACal(ByVal mt As Int32)
        Dim a4 As Double
        Dim a2 As Double
        Dim a20 As Double

        Dim out420 As Double
        Dim out420V As Double

        Dim zz As Double

        zz = 0
        Dim FSmininput As Double
        Dim FSzero As Double
        Dim FSspan As Double
        Dim FSmin As Double
        Dim FSmax As Double

        ' The output is calculated only while UpdateCount is at most 0. Otherwise out420 and zz
        ' stay 0.
        If UpdateCount <= 0 Then
            zz = feettounits(RecData(19))
            FSmininput = feettounits(RecData(29))
            FSzero = RecData(31)
            FSspan = RecData(30)
            FSmin = RecData(22)
            FSmax = RecData(23)

            a2 = zz - FSmininput
            a4 = FSzero - FSspan
            a20 = FSmax - FSmin

            If RecData(2) = 1 Then
                ' The reading is measured from the lower of the two points and clamped to [0,
                ' upper point]. With FSzero 10, FSspan 2, limits 4–20 and s2 = 6: a4 = 8 and
                ' out420V = 4, giving 4 + 16 × 4 / 8 = 12.
                If FSzero > FSspan Then
                    a4 = FSzero - FSspan
                    If s2 < FSspan Then
                        out420V = 0
                    Else
                        out420V = s2 - FSspan

                        If out420V > FSzero Then out420V = FSzero
                    End If

                Else
                    a4 = FSspan - FSzero
                    If s2 < FSzero Then
                        out420V = 0
                    Else
                        out420V = s2 - FSzero
                        If out420V > FSspan Then out420V = FSspan
                    End If

                End If

                If RecData(2) = 1 Then

                    s3 = out420V.ToString
                End If

                ' When FSzero is above FSspan the output rises from the lower limit. Otherwise it
                ' falls from the upper limit.
                If FSzero > FSspan Then

                    out420 = FSmin + a20 * (s3 / a4)
                Else

                    out420 = FSmax - a20 * (s3 / a4)
                End If


                If out420 < FSmin Then
                    out420 = FSmin
                End If
                If out420 > FSmax Then
                    out420 = FSmax
                End If
            End If
            ' Modes 2 and 6 use s3, the unrounded reading text left by counttounit, and then
            ' replace s3 with the clamped offset.
            If RecData(2) = 2 Or RecData(2) = 6 Then
                If FSzero > FSspan Then

                    a4 = FSzero - FSspan
                    If s3 < FSspan Then
                        out420V = 0
                    Else
                        out420V = s3 - FSspan

                        If out420V > FSzero Then out420V = FSzero
                    End If

                Else

                    a4 = FSspan - FSzero
                    If s3 < FSzero Then
                        out420V = 0
                    Else
                        out420V = s3 - FSzero
                        If out420V > FSspan Then out420V = FSspan
                    End If


                End If


                s3 = out420V.ToString

                If FSzero > FSspan Then

                    out420 = FSmin + a20 * (s3 / a4)
                Else

                    out420 = FSmax - a20 * (s3 / a4)
                End If
                If out420 < FSmin Then
                    out420 = FSmin
                End If
                If out420 > FSmax Then
                    out420 = FSmax
                End If
            End If
            ' Modes 3–5 use the KC text in s4 and copy it into s3 first. The output is computed
            ' from the numeric out420V rather than from s3.
            If RecData(2) > 2 And RecData(2) < 6 Then
                s3 = s4
                If FSzero > FSspan Then

                    a4 = FSzero - FSspan
                    If s4 < FSspan Then
                        out420V = 0
                    Else
                        out420V = s4 - FSspan

                        If out420V > FSzero Then out420V = FSzero
                    End If

                Else

                    a4 = FSspan - FSzero
                    If s4 < FSzero Then
                        out420V = 0
                    Else
                        out420V = s4 - FSzero
                        If out420V > FSspan Then out420V = FSspan

                    End If

                End If

                If RecData(2) = 1 Then

                    s3 = out420V.ToString
                End If

                If FSzero > FSspan Then

                    out420 = FSmin + a20 * (out420V / a4)
                Else

                    out420 = FSmax - a20 * (out420V / a4)
                End If
                If out420 < FSmin Then
                    out420 = FSmin
                End If
                If out420 > FSmax Then
                    out420 = FSmax
                End If
            End If

        End If

        ' The result is latched only while the distance text is below zz, the zero distance in
        ' display units. When UpdatePanel is 10 and UpdateCount is above 1, -1000 is latched
        ' instead.
        If s2 < zz Then
            Hold420 = out420
            If UpdatePanel = 10 And UpdateCount > 1 Then
                Hold420 = -1000
            End If
        End If
        Dim s99 As String
        ' The format has a trailing space, so 12 gives "12.00 ".
        s99 = Format(out420, "##.00 ")


        If mt = 0 Then

            ' During fail safe RecData(14) chooses the text: 2 gives "22.00" and 1 gives "3.8".
            ' For 0 the text is the latched Hold420, or "Fail Safe" when Hold420 is 0. Other codes
            ' keep the computed value.
            If FailSafeHold = 1 Then
                If RecData(14) = 2 Then s99 = "22.00"
                If RecData(14) = 1 Then s99 = "3.8"
                If RecData(14) = 0 Then
                    s99 = Format(Hold420, "##.00")
                    If Hold420 = 0 Then s99 = "Fail Safe"
                End If
            End If
            Save420 = "4-20mA = " & s99

        Else
            If FailSafeHold2nd = 1 Then
                If RecData(14) = 2 Then s99 = "22.00"
                If RecData(14) = 1 Then s99 = "3.8"
                If RecData(14) = 0 Then
                    s99 = Format(Hold420, "##.00")
                    If Hold420 = 0 Then s99 = "Fail Safe"
                End If
            End If
            ' The second-channel text begins with " , " and has no label, unlike Save420.
            Save4202nd = " , " & s99


        End If
    End Sub
    ''' <summary>
    ''' Volume up to level fd for a cylinder with diameter DataParm(4) over a bottom section of
    ''' height DataParm(5). Within the bottom section it applies πh(3a² + h²)/6, with the radius
    ''' shrunk in proportion to the level. Above it, it adds a cylinder for the extra height.
    ''' Diameter 4, bottom 2 and fd 5 give 16.755 + 37.699 = 54.45.
    ''' </summary>
    Public Function SCTWHB(ByVal fd As Double) As Double
        f3 = DataParm(4) / 2
        f4 = DataParm(5)
        If fd <= f4 Then

            f3 = f3 * fd / f4
            f4 = fd
            SCTWHB = PI * f4 * (3 * f3 * f3 + f4 * f4) / 6
        Else

            f5 = PI * f4 * (3 * f3 * f3 + f4 * f4) / 6
            f6 = PI * f3 * f3 * (fd - f4)
            SCTWHB = f6 + f5
        End If

    End Function

    ''' <summary>
    ''' Frustum volume πh(R² + r² + Rr)/3, with top radius DataParm(4)/2, bottom radius
    ''' DataParm(5)/2 and height DataParm(6). A cylinder of the top radius is added above that
    ''' height. Diameters 4 and 2, height 3 and fd 3 give 7π = 21.99.
    ''' </summary>
    Public Function SCTWCB(ByVal fd As Double) As Double
        f3 = DataParm(4) / 2
        f4 = DataParm(5) / 2
        f5 = DataParm(6)

        If fd > f5 Then


            f7 = PI * f5 * (f3 * f3 + f4 * f4 + f3 * f4) / 3
            f6 = PI * f3 * f3 * (fd - f5)
            SCTWCB = f6 + f7
        Else

            ' Below the frustum top, the upper radius narrows linearly toward the bottom radius.
            ' It stays fixed when the top radius is not the larger one.
            If f3 > f4 Then
                f6 = f3 - f4
            Else
                f6 = 0
            End If


            f3 = f3 - (f6 * (f5 - fd) / f5)


            f5 = fd

            SCTWCB = PI * f5 * (f3 * f3 + f4 * f4 + f3 * f4) / 3
        End If
    End Function
    ''' <summary>
    ''' DataParm(4) and DataParm(5) are the top rectangle, DataParm(6) and DataParm(7) the bottom
    ''' rectangle, and DataParm(8) the transition height. Below that height both sides are
    ''' interpolated, and the mean of the current and bottom areas is multiplied by fd. Above it,
    ''' the full top area is added per unit of height. Top 4 × 4, bottom 2 × 2, height 2 and fd 3
    ''' give 20 + 16 = 36.
    ''' </summary>
    Public Function SRT(ByVal fd As Double) As Double

        f2 = DataParm(4)
        f3 = DataParm(5)
        f4 = DataParm(6)
        f5 = DataParm(7)
        f6 = DataParm(8)
        If fd <= f6 Then


            f2 = f4 + (f2 - f4) * fd / f6
            f8 = f5 + (f3 - f5) * fd / f6
            f7 = (f2 * f8 + f4 * f5) / 2
            SRT = f7 * fd
        Else

            f7 = (f2 * f3 + f4 * f5) / 2
            f8 = f7 * f6
            SRT = f2 * f3 * (fd - f6) + f8
        End If

    End Function
    ''' <summary>
    ''' Length DataParm(4), diameter DataParm(5) and end depth DataParm(6), capped at three times
    ''' the radius. The level is capped at the diameter. The end part f5 grows linearly with the
    ''' level and is doubled, and the barrel part is the circular-segment area times the length.
    ''' </summary>
    Public Function HCT(ByVal fd As Double) As Double
        f3 = DataParm(4)
        f2 = DataParm(5)
        f6 = f2 / 2
        f4 = DataParm(6)
        If fd <= f2 Then
            GoTo l9007
        End If
        fd = f2
l9007:
        If f4 <= 3 * f6 Then
            GoTo l9008
        End If
        f4 = 3 * f6
l9008:

        f5 = (PI / 6) * f4 * f4 * (3 * f6 - f4)
        If fd < f6 Then
            GoTo l9009
        End If

        f7 = (fd - f6) / f6
        HCT = f5 * f7 + f5
        GoTo l9010
l9009:
        f7 = fd / f6
        HCT = f5 * f7
l9010:
        If fd >= f6 Then GoTo l9011
        ' Segment area below the centre is r²·acos((r−h)/r) − (r−h)·√(r² − (r−h)²). With r = 2 and
        ' fd = 1 this gives 4.1888 − 1.7321 = 2.4567, or 24.57 for a length of 10.
        f7 = f6 - fd
        f8 = f6 * f6 * Math.Acos(f7 / f6) - f7 * Math.Sqrt(f6 * f6 - f7 * f7)
        GoTo l9012
l9011:
        f7 = fd - f6
        f8 = f6 * f6 * Math.Acos(f7 / f6) - f7 * Math.Sqrt(f6 * f6 - f7 * f7)
        ' The circle less the empty segment above the level. Half full gives half the circle area,
        ' and full gives πr². With r = 2 and length 10, a full tank gives 125.66.
        f8 = PI * f6 * f6 - f8
l9012:
        f8 = f8 * f3
        HCT = 2 * HCT + f8
    End Function
    ''' <summary>
    ''' Spherical-cap volume πh²(3r − h)/3 with r = DataParm(4)/2. A full sphere of diameter 4 at fd
    ''' = 4 gives 32π/3 = 33.51.
    ''' </summary>
    Public Function ST(ByVal fd As Double) As Double
        f2 = DataParm(4) / 2
        ST = (PI / 3) * fd * fd * (3 * f2 - fd)
    End Function

    ''' <summary>
    ''' Power law RecData(34) × fd^RecData(35) on the raw bank 2 values, not the feet copies in
    ''' DataParm: 2 × 3^1.5 = 10.39.
    ''' </summary>
    Public Function Equation1(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        Equation1 = f2 * (fd ^ f3)


    End Function

    ''' <summary>
    ''' Equation1 multiplied by DataParm(11), the unconverted bank 2 slot 6 value.
    ''' </summary>
    Public Function Equation2(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        f4 = DataParm(11)
        Equation2 = f2 * f4 * (fd ^ f3)


    End Function

    ''' <summary>
    ''' Multiplies by DataParm(11) − RecData(37) × fd, floored at 0. With 4 and 0.5, fd = 2 gives a
    ''' factor of 3 and fd = 10 gives 0.
    ''' </summary>
    Public Function Equation3(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        f4 = DataParm(11)
        f5 = RecData(37)
        f6 = f4 - fd * f5
        If f5 * fd > f4 Then
            f6 = 0
        End If
        Equation3 = f2 * f6 * (fd ^ f3)


    End Function

    ''' <summary>
    ''' The level is taken as a fraction of DataParm(11), capped at 1, raised to RecData(35), then
    ''' multiplied by DataParm(11)^RecData(37).
    ''' </summary>
    Public Function Equation4(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        f4 = DataParm(11)
        f5 = RecData(37)
        If fd > f4 Then

            f7 = 1
        Else
            f7 = fd / f4
        End If

        Equation4 = f2 * (f7 ^ f3) * (f4 ^ f5)


    End Function
    ''' <summary>
    ''' Swaps the exponent roles of Equation4: the level takes RecData(37) and DataParm(11) takes
    ''' RecData(35), with no cap on the level.
    ''' </summary>
    Public Function Equation5(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        f4 = DataParm(11)
        f5 = RecData(37)


        Equation5 = f2 * (fd ^ f5) * (f4 ^ f3)


    End Function
    ''' <summary>
    ''' Same as Equation3 with a fixed factor of 0.2: DataParm(11) = 1 and fd = 2 give a factor of
    ''' 0.6, and the factor reaches 0 from fd = 5 up.
    ''' </summary>
    Public Function Equation6(ByVal fd As Double) As Double
        f2 = RecData(34)
        f3 = RecData(35)
        f4 = DataParm(11)
        f5 = f4 - fd * 0.2
        If 0.2 * fd > f4 Then
            f5 = 0
        End If

        Equation6 = f2 * f5 * (fd ^ f3)


    End Function
End Module
