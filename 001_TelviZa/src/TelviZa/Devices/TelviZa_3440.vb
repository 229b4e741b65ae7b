' Turns serial or BLE byte frames from a TelviZa 3440 handheld multimeter into readings for up to
' four value slots, plus mode flags, a device timestamp and a range/unit text. PreProcessData
' collects incoming chunks in Buffer and cuts out whole frames, which start with 0xA0, end with
' 0xA1 and have a length set by the content byte. ApplyData then works on RawData, which is
' presumably the frame returned by PreProcessData. For each slot it picks the field offsets by
' content type, calls ProcessRangeUnit to set units, range prefixes and flags, and runs
' PostProcessData once per filled slot. PostProcessData scales and rounds the value and also
' derives the raw value. The BT4 variant reuses all parsing and changes only the device info.
Imports System.Text

Namespace TelviZa.Devices
    ''' <summary>
    ''' Parses the frames laid out by their content byte (RawData(1)) and unit byte (RawData(2)),
    ''' with mode bits in RawData(3) and little-endian singles from offset 4 on.
    ''' </summary>
    Public Class TelviZa_3440_BT3
        Inherits Device

        Public Sub New(Data As Byte())
            MyBase.New(Data)
        End Sub

        ''' <summary>
        ''' Content byte values; each one fixes the frame length in PreProcessData and the field
        ''' offsets in ApplyData.
        ''' </summary>
        Private Enum FrameContent As Byte
            Normal = &H80
            MinMax = &H81
            Relative = &H82
            PeakMinMax = &H83
            AcDc = &H84
            Frequency = &H86
        End Enum

        ''' <summary>
        ''' Unit byte values; the m/µ prefixes in the names match the range prefixes that
        ''' ProcessRangeUnit and PostProcessData assign.
        ''' </summary>
        Private Enum FrameUnit As Byte
            FrequencyRelative = &H0
            Voltage_AC = &H1
            Voltage_DC = &H2
            mVoltage_DC = &H3
            Resistance = &H4
            Capacity = &H5
            Temperature = &H6
            Current_DC = &H7
            mCurrent_DC = &H8
            µCurrent_DC = &H9
            mCurrent_420 = &HA
            mVoltage_AC = &HB
            Current_AC = &HC
            mCurrent_AC = &HD
            µCurrent_AC = &HE
            Diode_Voltage = &HF
            FrequencyDuty = &H10
            Voltage_AC_Lo = &H11
            Continuity = &H12
            Voltage_DCAC = &H15
            mVoltage_DCAC = &H16
            Current_DCAC = &H17
            mCurrent_DCAC = &H18
            µCurrent_DCAC = &H19
            FrequencyPeak = &H1F
        End Enum

        ''' <summary>
        ''' Holds bytes across PreProcessData calls until a complete frame is present; bytes after
        ''' the cut frame stay here for the next call.
        ''' </summary>
        Private Buffer As New List(Of Byte)(58)

        ''' <summary>
        ''' Set only for content types whose frame carries a BCD timestamp; AcDc frames leave the
        ''' previous value in place.
        ''' </summary>
        Public DeviceDateTime As DateTime
        Public RangeUnitString As String
        ''' <summary>
        ''' Set for PeakMinMax frames; nothing in this class ever clears it.
        ''' </summary>
        Public Peak As Boolean

        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3440 BT3"
            Chipset = "DT9989"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.Serial
            PacketSize = 0
            ComSettings = "19230,8,N,1"
            ' The installer follows the bitness of Windows, not of this process.
            If Environment.Is64BitOperatingSystem Then
                Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_3440_BT3"), "CP210xVCPInstaller_x64.exe")
            Else
                Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_3440_BT3"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        ''' <summary>
        ''' Offsets depend on content. Normal reads the primary at 4, the overload limit at 8, the
        ''' range text at 12 and the timestamp at 17. MinMax reads 4, 8, 16 and 12 for the four
        ''' slots, the limit at 20, the text at 25 and the timestamp at 50. Relative and AcDc take
        ''' the primary from 12, the secondary from 8 and the third from 4.
        ''' </summary>
        Public Overrides Sub ApplyData()
            Try
                ' Checked here as well as in PreProcessData, because an unknown content byte would
                ' leave every offset below unset.
                Dim Content As FrameContent = CType(RawData(1), FrameContent)
                Select Case Content
                    Case FrameContent.Normal, FrameContent.MinMax, FrameContent.Relative, FrameContent.PeakMinMax, FrameContent.AcDc, FrameContent.Frequency
                        ' ok
                    Case Else
                        Throw New UnknownDataException("Unknown frame content: 0x" & RawData(1).ToString("X2"), RawData)
                End Select
                Select Case Content
                    Case FrameContent.Normal, FrameContent.MinMax, FrameContent.PeakMinMax, FrameContent.Frequency
                        Primary.Value = BitConverter.ToSingle(RawData, &H4)
                    Case FrameContent.Relative, FrameContent.AcDc
                        Primary.Value = BitConverter.ToSingle(RawData, &HC)
                End Select
                Select Case Content
                    Case FrameContent.MinMax, FrameContent.PeakMinMax, FrameContent.Frequency
                        Secondary.Value = BitConverter.ToSingle(RawData, &H8)
                        Secondary.IsSet = True
                    Case FrameContent.Relative, FrameContent.AcDc
                        Secondary.Value = BitConverter.ToSingle(RawData, &H8)
                        Secondary.IsSet = True
                End Select
                Select Case Content
                    Case FrameContent.MinMax, FrameContent.PeakMinMax
                        Third.Value = BitConverter.ToSingle(RawData, &H10)
                        Third.IsSet = True
                    Case FrameContent.Relative, FrameContent.AcDc
                        Third.Value = BitConverter.ToSingle(RawData, &H4)
                        Third.IsSet = True
                End Select
                Select Case Content
                    Case FrameContent.MinMax, FrameContent.PeakMinMax
                        Forth.Value = BitConverter.ToSingle(RawData, &HC)
                        Forth.IsSet = True
                End Select

                ' Stays NaN for AcDc, which has no overload field; PeakMinMax shares the MinMax
                ' offset, and Frequency has no overload field either.
                Dim OL As Single = Single.NaN
                Select Case Content
                    Case FrameContent.Normal
                        OL = BitConverter.ToSingle(RawData, &H8)
                    Case FrameContent.MinMax, FrameContent.PeakMinMax
                        OL = BitConverter.ToSingle(RawData, &H14)
                    Case FrameContent.Relative
                        OL = BitConverter.ToSingle(RawData, &H10)
                End Select

                ' Read date time if required
                Select Case Content
                    Case FrameContent.Normal
                        ' Offsets are those of the first BCD byte (year); ReadDateTimeFrame reads
                        ' six bytes from there.
                        DeviceDateTime = ReadDateTimeFrame(17)
                    Case FrameContent.MinMax
                        DeviceDateTime = ReadDateTimeFrame(50)
                    Case FrameContent.Relative
                        DeviceDateTime = ReadDateTimeFrame(25)
                    Case FrameContent.PeakMinMax
                        DeviceDateTime = ReadDateTimeFrame(38)
                    Case FrameContent.Frequency
                        DeviceDateTime = ReadDateTimeFrame(20)
                End Select

                Select Case Content
                    Case FrameContent.Normal
                        ' Four ASCII bytes with trailing NULs and spaces removed; leading spaces
                        ' remain, which PostProcessData relies on when it compares against " s"
                        ' and " h".
                        RangeUnitString = Encoding.ASCII.GetString(RawData, &HC, 4).TrimEnd(Chr(&H0), CChar(" "))
                    Case FrameContent.MinMax
                        RangeUnitString = Encoding.ASCII.GetString(RawData, &H19, 4).TrimEnd(Chr(&H0), CChar(" "))
                    Case FrameContent.Relative
                        RangeUnitString = Encoding.ASCII.GetString(RawData, &H14, 4).TrimEnd(Chr(&H0), CChar(" "))
                    Case FrameContent.PeakMinMax
                        RangeUnitString = Encoding.ASCII.GetString(RawData, &H18, 4).TrimEnd(Chr(&H0), CChar(" "))
                    Case FrameContent.Frequency
                        RangeUnitString = Encoding.ASCII.GetString(RawData, &H10, 4).TrimEnd(Chr(&H0), CChar(" "))
                End Select

                ' Process primary data
                ProcessRangeUnit(CType(RawData(2), FrameUnit), Content)
                ' ProcessRangeUnit must run first, because PostProcessData branches on the Unit
                ' and Range it assigns.
                PostProcessData(Primary, OL)
                If Secondary.IsSet Then
                    PostProcessData(Secondary, OL)
                    If Content = FrameContent.Frequency Then
                        ' A duty reading arrives as a fraction; for example 0.25 becomes 25, with
                        ' UnitValue rounded to 25.00 and shown with a "%" unit and no prefix.
                        Secondary.Value *= 100.0
                        Secondary.UnitValue = Math.Round(Secondary.UnitValue * 100, 2)
                        Secondary.Unit = "%"
                        Secondary.Range = ""
                        Secondary.DecimalPos = 2
                    Else
                        ' Other slots are copied after post-processing, so they take the primary's
                        ' final unit, including the °C/°F chosen for temperature.
                        Secondary.Unit = Primary.Unit
                    End If
                End If
                If Third.IsSet Then
                    PostProcessData(Third, OL)
                    Third.Unit = Primary.Unit
                End If
                If Forth.IsSet Then
                    PostProcessData(Forth, OL)
                    Forth.Unit = Primary.Unit
                End If
            Catch ex As Exception ' For breakpoints
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Returns Nothing until a whole frame is buffered, so callers must keep feeding chunks;
        ''' only one frame is cut per call, even if more are buffered.
        ''' </summary>
        Public Overrides Function PreProcessData(Data As Byte()) As Byte()
            ' Bytes that arrive before a 0xA0 start marker are dropped, which resynchronises the
            ' stream.
            If Buffer.Count = 0 AndAlso Data(0) <> &HA0 Then Return Nothing
            Buffer.AddRange(Data)
            If Buffer.Count < 2 Then Return Nothing
            Dim NeededLen As Integer
            ' Lengths include the 0xA0 start byte and 0xA1 end byte; for example, a 0x80 frame
            ' needs 27 bytes, so index 26 must hold 0xA1.
            Select Case Buffer(1)
                Case &H80 : NeededLen = 27
                Case &H81 : NeededLen = 59
                Case &H82 : NeededLen = 35
                Case &H83 : NeededLen = 47
                Case &H84 : NeededLen = 36
                Case &H86 : NeededLen = 30
                Case Else
                    Dim Unknown As Byte() = Buffer.ToArray
                    Buffer.Clear()
                    Throw New UnknownDataException("Unknown frame content: 0x" & Unknown(1).ToString("X2"), Unknown)
            End Select
            If Buffer.Count < NeededLen Then Return Nothing
            Dim Package(NeededLen - 1) As Byte
            Buffer.CopyTo(0, Package, 0, NeededLen)
            ' A bad end marker discards everything buffered, so the next frame must start again
            ' with 0xA0.
            If Package(NeededLen - 1) <> &HA1 Then
                Package = Buffer.ToArray
                Buffer.Clear()
                Throw New UnknownDataException("Can't parse data packet! LenReq=" & NeededLen, Package)
            End If
            Buffer.RemoveRange(0, NeededLen)
            Return Package
        End Function

        ''' <summary>
        ''' Fills in the slot's range prefix, scaled value, UnitValue, DecimalPos and RawValue, and
        ''' sets the Hold/Auto/LPF flags from RawData(3). Changes go back to the caller's field
        ''' through ByRef.
        ''' </summary>
        Private Sub PostProcessData(ByRef Data As ValueData, OL As Single)
            ' When this flag is true, the device or unit code has already fixed the prefix. When
            ' it stays false (F, Ω, % or Hz with no prefix yet), the magnitude switch below picks
            ' one.
            Dim SetRange As Boolean = False
            Select Case Data.Unit
                Case "F", "Ω", "%", "Hz"
                Case "V", "A"
                    ' For volts and amps, the prefix comes straight from the unit code; for
                    ' example, 0x08 (mA DC) gives "m".
                    Select Case RawData(2)
                        Case &H7, &HC, &H17
                            Data.Range = ""
                        Case &H8, &HD, &H18
                            Data.Range = "m"
                        Case &H9, &HE, &H19
                            Data.Range = "µ"
                        Case &H1, &H2, &HF, &H11, &H15
                            Data.Range = ""
                        Case &H3, &HB, &H16
                            Data.Range = "m"
                        Case &HA
                            Debugger.Break()
                    End Select
                    SetRange = True
                Case Else
                    SetRange = True
            End Select

            If Not String.IsNullOrEmpty(Data.Range) Then SetRange = True

            'Special OL-cases
            If Double.IsInfinity(Data.Value) Then
                Select Case Data.Unit
                    Case "Ω"
                        Data.Range = "M"
                        SetRange = True
                End Select
            End If

            ' Patch overload
            If OL <> Single.NaN Then
                If Data.Value > OL Then Data.Value = Double.PositiveInfinity
                If Data.Value < OL * -1 Then Data.Value = Double.NegativeInfinity
            End If

            ' Reset range for zero farad
            If Data.Unit = "F" AndAlso Data.Value = 0 Then
                ' A zero capacitance would fall into the "0.0 To 1000" case below and get no
                ' prefix, so "n" is forced here.
                Data.Range = "n"
                SetRange = True
            End If

            If Data.Unit = "Ω" AndAlso Beep = False AndAlso Double.IsInfinity(Data.Value) Then
                Data.Range = "M"
                SetRange = True
            End If

            ' Use farad for value, if faraday is used
            Select Case CType(RawData(2), FrameUnit)
                Case FrameUnit.Capacity
                    ' The device value is divided by 10^9. For example, 470 becomes 4.7E-7 F,
                    ' which the scaling below turns back into 470 with the prefix "n".
                    Data.Value = Data.Value / 1000 ^ 3
                    Data.UnitValue = Data.Value
                Case Else
                    Data.UnitValue = Data.Value
            End Select

            ' Scale value if automatically scaling will not work
            If Not SetRange Then
                ' Select Case ranges are tried in order and the first match wins, so a shared
                ' bound such as 0.001 goes to the earlier, smaller prefix. Zero and values below
                ' 1E-9 fall through to "0.0 To 1000".
                Select Case Math.Abs(Data.Value)
                    Case Double.PositiveInfinity, Double.NegativeInfinity
                        ' Nothing to do
                    Case 0.000000001 To 0.000001 ' nF
                        Data.Value *= 1000 ^ 3
                        Data.Range = "n"
                    Case 0.000001 To 0.001
                        Data.Value *= 1000 ^ 2
                        Data.Range = "µ"
                    Case 0.001 To 1
                        Data.Value *= 1000
                        Data.Range = "m"
                    Case 0.0 To 1000
                        Data.Range = ""
                    Case 1000 To 1000 ^ 2
                        Data.Value /= 1000
                        Data.Range = "k"
                    Case 1000 ^ 2 To 1000 ^ 3
                        Data.Value /= 1000 ^ 2
                        Data.Range = "M"
                    Case Else
                        Throw New App.DeveloperOutOfCoffeeException("P3440: Can't fix range.")
                End Select
            End If

            ' Set decimal posiion and round value
            If Not Double.IsInfinity(Data.Value) Then
                ' Picks DecimalPos from the magnitude. Rounding to 5 - DecimalPos decimals keeps
                ' five significant digits; for example, 12.34567 gets 2 and rounds to 12.346.
                Select Case Math.Abs(Data.Value)
                    Case 1000 To 10000
                        Data.DecimalPos = 4
                    Case 100 To 1000
                        Data.DecimalPos = 3
                    Case 10 To 100
                        Data.DecimalPos = 2
                    Case 0 To 10
                        Data.DecimalPos = 1
                    Case Else
                        Throw New App.DeveloperOutOfCoffeeException("P3440: Can't get value.")
                End Select
                Data.Value = Math.Round(Data.Value, 5 - Data.DecimalPos)
            End If

            ' Calculate raw value
            If Data.Unit = "°" Then
                ' The temperature scale is read only from the range text, with a leading space
                ' kept; any other text throws.
                If RangeUnitString = " s" Then
                    Data.Unit = "°C"
                ElseIf RangeUnitString = " h" Then
                    Data.Unit = "°F"
                Else
                    Throw New App.DeveloperOutOfCoffeeException("P3440: Can't determinate degree unit.")
                End If
            End If
            ' RawValue is the magnitude as five digits with no decimal point; for example, 12.346
            ' × 10^3 gives 12346. Infinite values (overload) are marked with Long.MaxValue.
            Select Case Math.Abs(Data.Value)
                Case Double.PositiveInfinity, Double.NegativeInfinity
                    Data.RawValue = Long.MaxValue
                Case 1000 To 10000
                    Data.RawValue = CLng(Math.Abs(Data.Value * 10 ^ 1))
                Case 100 To 1000
                    Data.RawValue = CLng(Math.Abs(Data.Value * 10 ^ 2))
                Case 10 To 100
                    Data.RawValue = CLng(Math.Abs(Data.Value * 10 ^ 3))
                Case 0 To 10
                    Data.RawValue = CLng(Math.Abs(Data.Value * 10 ^ 4))
                Case Else
                    Throw New App.DeveloperOutOfCoffeeException("P3440: Can't calculate raw value.")
            End Select

            ' Process modes
            Hold = (RawData(3) And &H1) <> 0
            ' Auto is true when bit 1 is clear, while Hold and LPF are true when their bits are
            ' set.
            Auto = (RawData(3) And &H2) = 0
            LPF = (RawData(3) And &H8) <> 0
        End Sub

        ''' <summary>
        ''' Packed BCD to binary; for example, 0x23 gives 2×10+3 = 23.
        ''' </summary>
        Private Function Bcd2Dec(Value As Byte) As Byte
            Return CByte((Value >> 4) * 10) + (Value And &HF)
        End Function

        ''' <summary>
        ''' Reads six BCD bytes in the order year, month, day, hour, minute, second, with the year
        ''' taken as two digits after 2000. Out-of-range values make the DateTime constructor throw.
        ''' </summary>
        Private Function ReadDateTimeFrame(Index As Integer) As DateTime
            Dim Year As Byte = Bcd2Dec(RawData(Index + 0))
            Dim Month As Byte = Bcd2Dec(RawData(Index + 1))
            Dim Day As Byte = Bcd2Dec(RawData(Index + 2))
            Dim Hour As Byte = Bcd2Dec(RawData(Index + 3))
            Dim Minute As Byte = Bcd2Dec(RawData(Index + 4))
            Dim Second As Byte = Bcd2Dec(RawData(Index + 5))
            Return New DateTime(Year + 2000, Month, Day, Hour, Minute, Second)
        End Function

        ''' <summary>
        ''' Sets the AC/DC/Min/Max/REL/Peak/Diode/Beep flags and assigns them only as True. It also
        ''' sets the primary unit and prefix, and for frequency modes the secondary and third units.
        ''' An unknown unit code throws, so ApplyData stops before any post-processing.
        ''' </summary>
        Private Sub ProcessRangeUnit(FUnit As FrameUnit, Content As FrameContent)
            ' AC / DC
            Select Case FUnit
                Case FrameUnit.Voltage_AC, FrameUnit.mVoltage_AC, FrameUnit.Current_AC, FrameUnit.mCurrent_AC, _
                    FrameUnit.µCurrent_AC, FrameUnit.Voltage_AC_Lo
                    AC = True
                Case FrameUnit.Voltage_DC, FrameUnit.mVoltage_DC, FrameUnit.Current_DC, FrameUnit.mCurrent_DC, _
                    FrameUnit.µCurrent_DC
                    DC = True
                Case FrameUnit.Voltage_DCAC, FrameUnit.mVoltage_DCAC, FrameUnit.Current_DCAC, FrameUnit.mCurrent_DCAC, _
                    FrameUnit.µCurrent_DCAC
                    AC = True
                    DC = True
            End Select

            ' Set primary range
            Select Case FUnit
                ' Only prefixed codes set Primary.Range; the other codes keep whatever range the
                ' slot already has.
                Case FrameUnit.mVoltage_DC, FrameUnit.mCurrent_DC, FrameUnit.mVoltage_AC, FrameUnit.mCurrent_AC, FrameUnit.mVoltage_DCAC, FrameUnit.mCurrent_DCAC
                    Primary.Range = "m"
                Case FrameUnit.µCurrent_DC, FrameUnit.µCurrent_AC, FrameUnit.µCurrent_DCAC
                    Primary.Range = "µ"
            End Select

            ' Primary Unit
            Select Case FUnit
                Case FrameUnit.Voltage_AC, FrameUnit.Voltage_DC, FrameUnit.mVoltage_DC, FrameUnit.mVoltage_AC, _
                    FrameUnit.Diode_Voltage, FrameUnit.Voltage_AC_Lo, FrameUnit.Voltage_DCAC, FrameUnit.mVoltage_DCAC
                    Primary.Unit = "V"
                Case FrameUnit.Resistance, FrameUnit.Continuity
                    Primary.Unit = "Ω"
                Case FrameUnit.Capacity
                    Primary.Unit = "F"
                Case FrameUnit.Temperature
                    Primary.Unit = "°"
                Case FrameUnit.Current_DC, FrameUnit.mCurrent_DC, FrameUnit.µCurrent_DC, FrameUnit.Current_AC, FrameUnit.mCurrent_AC, FrameUnit.µCurrent_AC, _
                    FrameUnit.Current_DCAC, FrameUnit.mCurrent_DCAC, FrameUnit.µCurrent_DCAC
                    Primary.Unit = "A"
                Case FrameUnit.mCurrent_420
                    ' The 4-20 mA code is reported as a percentage rather than as a current.
                    Primary.Unit = "%"
                Case FrameUnit.FrequencyDuty, FrameUnit.FrequencyPeak
                    Primary.Unit = "Hz"
                    Secondary.Unit = "%"
                Case FrameUnit.FrequencyRelative
                    Primary.Unit = "Hz"
                    Secondary.Unit = "Hz"
                    Third.Unit = "Hz"
                Case Else
                    Throw New UnknownDataException("Unknown frame unit: 0x" & RawData(2).ToString("X2"), RawData)
            End Select

            ' Modes
            Select Case Content
                Case FrameContent.MinMax
                    Min = True
                    Max = True
                Case FrameContent.Relative
                    REL = True
                Case FrameContent.PeakMinMax
                    Peak = True
                Case FrameContent.Frequency
                    ' Sets the same field from the same offset that ApplyData already used for
                    ' Frequency frames.
                    RangeUnitString = Encoding.ASCII.GetString(RawData, &H10, 4).TrimEnd(Chr(&H0), CChar(" "))
            End Select

            ' Special
            Select Case FUnit
                Case FrameUnit.Diode_Voltage
                    Diode = True
                Case FrameUnit.Continuity
                    ' Continuity sets Beep, which PostProcessData checks when it decides on the
                    ' "M" prefix for an infinite ohm value.
                    Beep = True
            End Select
        End Sub

    End Class

    ''' <summary>
    ''' Uses the same frame format and parsing as BT3 but over BLE; only the device info differs.
    ''' </summary>
    Public NotInheritable Class TelviZa_3440_BT4
        Inherits TelviZa_3440_BT3

        Public Sub New(Data As Byte())
            MyBase.New(Data)
        End Sub

        ''' <summary>
        ''' Leaves Driver unset, unlike the BT3 ApplyInfo, which picks an installer for the serial
        ''' adapter.
        ''' </summary>
        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3440 BT4"
            Chipset = "DT9989, TI CC2540"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.BLE
            PacketSize = 0
            ComSettings = "19230,8,N,1"
        End Sub
    End Class

End Namespace
