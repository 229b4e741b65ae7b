' Decodes the 14-byte serial frames of a TelviZa 4000 table multimeter into the shared Device
' readings. PreProcessData collects incoming bytes in a persistent buffer, resynchronises on a
' byte whose high nibble is 0xA and returns one complete frame per call. ApplyData then reads the
' frame held in RawData and fills Primary, Secondary and flags such as AC, DC, Hold, REL, Min, Max
' and Avg. ApplyInfo supplies the fixed description, including the PacketSize of 14 that
' PreProcessData uses to cut frames. Unrecognised bit patterns end in an UnknownDataException,
' which mostly carries the raw frame.
Namespace TelviZa.Devices

#Region "TelviZa 4000"
''' <summary>
''' Frame layout used throughout: byte 0 holds the sync marker and the primary decimal selector;
''' bytes 1 to 3 hold the function code and flag bits; bytes 4 to 8 are the primary digits; bytes 9
''' to 13 are the secondary digits.
''' </summary>
Public NotInheritable Class TelviZa_4000
    Inherits Device

    ''' <summary>
    ''' Holds bytes received across PreProcessData calls until a full frame can be cut from its
    ''' front. Leftover bytes, including the start of the next frame, stay here for the next call.
    ''' </summary>
    Private Buffer As List(Of Byte)


#Region "Con-/Destructors"
    Public Sub New(ByVal Data() As Byte)
        MyBase.New(Data)
        ' Capacity 14 matches PacketSize, so one frame fits without the list growing; the list
        ' still grows when larger chunks arrive.
        Buffer = New List(Of Byte)(14)
    End Sub
#End Region

#Region "Overriden Functions"
    ''' <summary>
    ''' Sets only the fixed properties for this model and touches no frame data.
    ''' </summary>
    Public Overrides Sub ApplyInfo()
        Model = "TelviZa 4000"
        Chipset = "(not set)"
        Type = Devices.DeviceType.TableDMM

        Connection = Devices.ConnectionType.Serial

        ' PreProcessData cuts frames of exactly this many bytes, and ApplyData reads indices 0 to
        ' 13, so the two must agree.
        PacketSize = 14

        ' 2400 baud, 8 data bits, even parity, 1 stop bit.
        ComSettings = "2400,8,E,1"

        ' The installer follows the bitness of Windows, not of this process.
        If Environment.Is64BitOperatingSystem Then
            Driver = System.IO.Path.Combine(System.IO.Path.Combine("Driver", "TelviZa_4000"), "SETUP_x64.exe")
        Else
            Driver = System.IO.Path.Combine(System.IO.Path.Combine("Driver", "TelviZa_4000"), "SETUP_x86.exe")
        End If
    End Sub

    ''' <summary>
    ''' The order of steps matters. The function code is decoded before the decimal tables because
    ''' those tables depend on it. Primary.Value is computed before the overload and sign bits
    ''' because they modify it. UnitValue comes last so that it reflects both.
    ''' </summary>
    Public Overrides Sub ApplyData()
        Try
            ' Check for the MSB == 0 bit in bytes 1 to 3
            For i As Integer = 1 To 3
                ' A set top bit in any of these bytes rejects the frame before any reading field
                ' is written.
                If ((RawData(i) And &H80) <> 0) Then Throw New UnknownDataException("MSB not 0!", RawData)
            Next i

            ' Display 1 unit / special byte
            Select Case RawData(1) And &H1F
                ' The low five bits of byte 1 are the function code, accepted here only from 0 to
                ' 19. For example, byte 1 = 0x48 gives code 8 (Ω), with Hold carried separately by
                ' bit 0x40.
                Case 0, 1, 2
                    Primary.Unit = "V"
                Case 3, 4, 5
                    Primary.Unit = "V"
                    Primary.Range = "m"
                Case 6
                    Primary.Unit = "Hz"
                Case 7
                    Primary.Unit = "V"
                    Diode = True
                Case 8, 9
                    Primary.Unit = "Ω"
                Case 10
                    Primary.Unit = "F"
                Case 11, 12, 13
                    Primary.Unit = "A"
                    Primary.Range = "µ"
                Case 14, 15, 16
                    Primary.Unit = "A"
                    Primary.Range = "m"
                Case 17, 18
                    Primary.Unit = "A"
                    Primary.Range = ""
                Case 19
                    Primary.Unit = "A"
                    Primary.Range = ""
                ' Codes 20 to 31 are rejected here, so the later tables only ever see codes 0 to
                ' 19.
                Case Else
                    Throw New UnknownDataException("Unknown or invalid option 2 byte!", RawData)
            End Select

            ' MeasuringType
            Select Case (RawData(1) And &H1F)
                ' The coupling flags are set from the same function code. Each voltage or current
                ' group has one AC, one DC and one AC+DC code, and codes 6 to 10 set neither flag.
                Case 0, 4, 12, 15, 18
                    AC = True
                Case 1, 3, 11, 14, 17
                    DC = True
                Case 2, 5, 13, 16, 19
                    AC = True
                    DC = True
            End Select

            ' Each digit byte may be 0 to 10; 11 or more rejects the frame before the digits are
            ' summed.
            For i As Integer = 4 To 8
                If RawData(i) > 10 Then Throw New UnknownDataException("Invalid primary value!", RawData)
            Next i

            Try
                ' Bytes 4 to 8 are the five primary digits, most significant first, so 0,1,2,3,4
                ' gives 1234. The leading digit is multiplied as a Long, since up to 10 × 10000
                ' does not fit a UShort. Any exception here becomes an UnknownDataException.
                Primary.RawValue = RawData(4) * 10000L
                Primary.RawValue += RawData(5) * 1000US
                Primary.RawValue += RawData(6) * 100US
                Primary.RawValue += RawData(7) * 10US
                Primary.RawValue += RawData(8)
            Catch ex As Exception
                Throw New UnknownDataException("Can't parse main value.", RawData)
            End Try

            ' Decimal Point
            Select Case RawData(1) And &H1F
                ' The low nibble of byte 0 picks the decimal position for the current function;
                ' the high nibble is the 0xA sync marker. DecimalPos n always pairs with dividing
                ' RawValue by 10^(5−n): position 1 divides by 10000, and position 5 does not
                ' divide.
                Case 0, 1, 2
                    ' For volts, nibbles 0 to 3 move the point from after the first digit to after
                    ' the fourth. With digits 0,1,2,3,4 the reading is 0.1234, 1.234, 12.34 or
                    ' 123.4.
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                        Case 1
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                        Case 2
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                        Case 3
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 3, 4, 5, 30
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 6
                    ' Frequency sets its own prefix here, stepping from none through k to M as the
                    ' nibble rises. For example, nibble 4 with RawValue 1234 gives 12.34 kHz.
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = ""
                        Case 2
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                            Primary.Range = "k"
                        Case 3
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "k"
                        Case 4
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "k"
                        Case 5
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                            Primary.Range = "M"
                        Case 6
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "M"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 7
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 8
                    ' Resistance steps through Ω, kΩ and MΩ. Nibble 2 with RawValue 1234 gives
                    ' 1.234 kΩ, which the prefix conversion below turns into a UnitValue of 1234.
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                            Primary.Range = "k"
                        Case 2
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "k"
                        Case 3
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "k"
                        Case 4
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                            Primary.Range = "M"
                        Case 5
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "M"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 9
                    Select Case (RawData(0) And &HF)
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = ""
                            ' Code 9 shares the Ω unit with code 8 but has a single range, and it
                            ' also raises Beep.
                            Beep = True
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 10
                    ' Capacitance starts in nF and switches to µF from nibble 2. Nibble 5 keeps
                    ' the five digits as a whole number of µF.
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "n"
                        Case 1
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10
                            Primary.Range = "n"
                        Case 2
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "µ"
                        Case 3
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "µ"
                        Case 4
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10
                            Primary.Range = "µ"
                        Case 5
                            Primary.DecimalPos = 5
                            Primary.Value = Primary.RawValue
                            Primary.Range = "µ"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                ' The current groups write the same prefix that the unit table already chose, so
                ' the nibble only moves the decimal point.
                Case 11, 12, 13
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "µ"
                        Case 1
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10
                            Primary.Range = "µ"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 14, 15, 16
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = "m"
                        Case 1
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100
                            Primary.Range = "m"
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case 17, 18, 19
                    Select Case RawData(0) And &HF
                        Case 0
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000
                            Primary.Range = ""
                        Case 1
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000
                            Primary.Range = ""
                        Case Else
                            Throw New UnknownDataException("Unknown option 1 byte or option 1 & 2 combination.", RawData)
                    End Select
                Case Else
                    Throw New UnknownDataException("Unknown option 1 byte.", RawData)
            End Select

            ' Check for HOLD
            If (RawData(1) And &H40) <> 0 Then
                ' Bit 0x40 sits above the five-bit function code, so it never influences the
                ' function tables above.
                Hold = True
            Else
                Hold = False
            End If

            ' Check for display crap
            If (RawData(1) And &H20) <> 0 Then
                ' Bit 0x20 of byte 1 replaces the decoded digits with positive infinity. The sign
                ' is applied afterwards, so a flagged negative DC reading becomes negative
                ' infinity.
                Primary.Value = Double.PositiveInfinity
            End If

            ' Sign
            If (RawData(2) And &H20) <> 0 AndAlso AC = False Then
                ' The sign bit is ignored whenever AC is set, so AC and AC+DC readings are never
                ' negated here. For a DC frame with byte 2 = 0x20 and a value of 1.234, the result
                ' is −1.234.
                Primary.Value *= -1
            End If

            ' Auto Off
            If (RawData(2) And &H10) <> 0 Then
                ' The flag is inverted relative to the bit: a set 0x10 clears Auto, and a clear
                ' bit sets it.
                Auto = False
            Else
                Auto = True
            End If

            ' REL
            If (RawData(2) And &H4) <> 0 Then
                REL = True
            Else
                REL = False
            End If

            ' Check for bargraph things
            If (RawData(2) And &H2) <> 0 Then
                ' Bits 0x2 and 0x1 of byte 2 and bit 0x8 of byte 3 choose the secondary unit. They
                ' are tested in this order, so when several are set the last match wins: % over Hz
                ' over dBm.
                Secondary.Unit = "dBm"
            End If

            If (RawData(2) And &H1) <> 0 Then
                Secondary.Unit = "Hz"
            End If

            If (RawData(3) And &H8) <> 0 Then
                Secondary.Unit = "%"
            End If

            ' Check for AVG, MAX, MIN
            If (RawData(3) And &H4) <> 0 Then
                ' Avg, Min and Max each mirror one low bit of byte 3. Together with REL they
                ' decide below whether the secondary digits are decoded at all.
                Avg = True
            Else
                Avg = False
            End If

            If (RawData(3) And &H2) <> 0 Then
                Min = True
            Else
                Min = False
            End If

            If (RawData(3) And &H1) <> 0 Then
                Max = True
            Else
                Max = False
            End If

            ' Converts the displayed value to base units from the prefix left in Primary.Range;
            ' for example, 12.34 with k gives 12340. Infinity stays infinite after scaling.
            Select Case Primary.Range
                Case "n"
                    Primary.UnitValue = Primary.Value / 1000000000.0
                Case "µ"
                    Primary.UnitValue = Primary.Value / 1000000.0
                Case "m"
                    Primary.UnitValue = Primary.Value / 1000.0
                Case ""
                    Primary.UnitValue = Primary.Value
                Case "k"
                    Primary.UnitValue = Primary.Value * 1000.0
                Case "M"
                    Primary.UnitValue = Primary.Value * 1000000.0
                Case Else
                    ' Unlike the other checks, this exception carries only the range text and not
                    ' the frame.
                    Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
            End Select

            ' Without a bargraph unit and with none of REL, Min, Max and Avg set, the secondary
            ' digits are not decoded, and no Secondary field is written in this call.
            If String.IsNullOrEmpty(Secondary.Unit) AndAlso REL = False AndAlso Min = False AndAlso Max = False AndAlso Avg = False Then GoTo SkipSecondary

            ' Secondary display
            For i As Integer = 9 To 13
                ' %3 & %4
                If RawData(i) > 10 Then
                    ' A byte above 10 keeps only its low nibble, so 0x35 is read as 5. The byte in
                    ' RawData itself is overwritten, so anything reading the frame afterwards sees
                    ' the masked value.
                    RawData(i) = RawData(i) And &HF
                End If

                ' After masking a byte can still be 11 to 15; for example, 0x3B becomes 11 and
                ' rejects the frame.
                If RawData(i) > 10 Then Throw New UnknownDataException("Invalid secondary value!", RawData)
            Next i

            Try
                ' Uses the same positional sum as the primary digits but with UInteger products,
                ' so digits 0,0,5,0,0 give 500.
                Secondary.RawValue = RawData(9) * 10000UI
                Secondary.RawValue += RawData(10) * 1000UI
                Secondary.RawValue += RawData(11) * 100UI
                Secondary.RawValue += RawData(12) * 10UI
                Secondary.RawValue += RawData(13)
            Catch ex As Exception
                Throw New UnknownDataException("Can't parse second value.", RawData)
            End Try

            ' Set the decimal point and range
            If Secondary.Unit = "%" Then
                ' Percent uses one fixed scale, RawValue / 100, so digits 0,0,5,0,0 read as 5.
                Secondary.DecimalPos = 3
                Secondary.Value = Secondary.RawValue / 100
                Secondary.IsSet = True
            ElseIf Secondary.Unit = "Hz" OrElse Secondary.Unit = "dBm" Then
                ' Bits 0x70 of byte 3 form the secondary decimal selector, separate from the
                ' primary's nibble in byte 0. For Hz and dBm, 0x20 to 0x40 also switch the prefix
                ' to k; for example, 0x30 with RawValue 1234 gives 1.234 k.
                Select Case RawData(3) And &H70
                    Case 0
                        Secondary.DecimalPos = 2
                        Secondary.Value = Secondary.RawValue / 1000
                        Secondary.IsSet = True
                    Case &H10
                        Secondary.DecimalPos = 3
                        Secondary.Value = Secondary.RawValue / 100
                        Secondary.IsSet = True
                    Case &H20
                        Secondary.DecimalPos = 1
                        Secondary.Value = Secondary.RawValue / 10000
                        Secondary.Range = "k"
                        Secondary.IsSet = True
                    Case &H30
                        Secondary.DecimalPos = 2
                        Secondary.Value = Secondary.RawValue / 1000
                        Secondary.Range = "k"
                        Secondary.IsSet = True
                    Case &H40
                        Secondary.DecimalPos = 3
                        Secondary.Value = Secondary.RawValue / 100
                        Secondary.Range = "k"
                        Secondary.IsSet = True
                    Case Else
                        Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                End Select
            Else
                ' Reached when no bargraph unit was chosen. The secondary then mirrors the
                ' primary's unit and prefix and reads the 0x70 selector through a table picked by
                ' them.
                If REL OrElse Min OrElse Max OrElse Avg Then
                    Secondary.Unit = Primary.Unit
                    Secondary.Range = Primary.Range
                    Secondary.IsSet = True

                    Select Case Primary.Unit
                        Case "V", "A"
                            ' For V and A the scale depends on the copied prefix. Selector 0x10
                            ' divides by 1000 with no prefix and by 100 with m, so the same
                            ' selector gives a different point position at each prefix.
                            Select Case Secondary.Range
                                Case ""
                                    Select Case RawData(3) And &H70
                                        Case 0
                                            Secondary.DecimalPos = 1
                                            Secondary.Value = Secondary.RawValue / 10000
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 2
                                            Secondary.Value = Secondary.RawValue / 1000
                                            Secondary.IsSet = True
                                        Case &H20
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case "m"
                                    Select Case RawData(3) And &H70
                                        Case 0
                                            Secondary.DecimalPos = 2
                                            Secondary.Value = Secondary.RawValue / 1000
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100
                                            Secondary.IsSet = True
                                        Case &H20
                                            Secondary.DecimalPos = 4
                                            Secondary.Value = Secondary.RawValue / 10
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case "µ"
                                    Select Case RawData(3) And &H70
                                        Case &H0
                                            Secondary.DecimalPos = 3
                                            Secondary.Value = Secondary.RawValue / 100
                                            Secondary.IsSet = True
                                        Case &H10
                                            Secondary.DecimalPos = 4
                                            Secondary.Value = Secondary.RawValue / 10
                                            Secondary.IsSet = True
                                        Case Else
                                            Throw New UnknownDataException("Unknown secondary decimal position!", RawData)
                                    End Select
                                Case Else
                                    Throw New UnknownDataException("Unknown range for secondary display!", RawData)
                            End Select
                        Case "Ω"
                            ' Resistance ignores the copied prefix and sets its own from the
                            ' selector, so the secondary can show a different range from the
                            ' primary. For example, 0x40 with RawValue 1234 gives 0.1234 M.
                            Select Case RawData(3) And &H70
                                Case &H0
                                    Secondary.DecimalPos = 3
                                    Secondary.Value = Secondary.RawValue / 100
                                    Secondary.IsSet = True
                                Case &H10
                                    Secondary.DecimalPos = 1
                                    Secondary.Value = Secondary.RawValue / 10000
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H20
                                    Secondary.DecimalPos = 2
                                    Secondary.Value = Secondary.RawValue / 1000
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H30
                                    Secondary.DecimalPos = 3
                                    Secondary.Value = Secondary.RawValue / 100
                                    Secondary.IsSet = True
                                    Secondary.Range = "k"
                                Case &H40
                                    Secondary.DecimalPos = 1
                                    Secondary.Value = Secondary.RawValue / 10000
                                    Secondary.IsSet = True
                                    Secondary.Range = "M"
                                Case &H50
                                    Secondary.DecimalPos = 2
                                    Secondary.Value = Secondary.RawValue / 1000
                                    Secondary.IsSet = True
                                    Secondary.Range = "M"
                                Case Else
                                    Throw New UnknownDataException("Unknown secondary decimal position or range!", RawData)
                            End Select
                        Case Else
                            ' Hz and F primaries reject the frame here whenever REL, Min, Max or
                            ' Avg is on.
                            Throw New UnknownDataException("Unknown unit for secondary display!", RawData)
                    End Select
                End If
            End If

            ' Check for display crap
            If (RawData(2) And &H8) <> 0 Then
                ' Bit 0x8 of byte 2 is the secondary's overload bit and bit 0x40 its sign. Unlike
                ' the primary, the secondary sign is applied whatever AC is.
                Secondary.Value = Double.PositiveInfinity
            End If

            ' Sign
            If (RawData(2) And &H40) <> 0 Then
                Secondary.Value *= -1
            End If

' The skip jump and the full secondary path meet here, so BargraphVisible is cleared for every
' frame that gets this far.
SkipSecondary:
            ' Bar
            ' Bargraph
            BargraphVisible = False
        Catch ex As Exception
            ' Rethrows without wrapping, so callers see the same UnknownDataException or runtime
            ' error that decoding raised.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns one frame of PacketSize bytes once enough have accumulated, and Nothing otherwise,
    ''' so callers keep feeding chunks. A call that completes more than one frame still returns only
    ''' the first; the rest stays in Buffer for later calls.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()

        Buffer.AddRange(Data)
        ' Byte 0 needs to be 0xAx
        Try

            ' Finds the first byte whose high nibble is 0xA and drops everything before it. For
            ' example, 12 34 A2 … loses 0x12 and 0x34. When no byte matches, nothing is dropped.
            For i As Integer = 0 To Buffer.Count - 1
                If (Buffer(i) And &HF0) = &HA0 Then

                    If i > 0 Then Buffer.RemoveRange(0, i)

                    Exit For
                End If
            Next

            ' The frame is copied out and removed from the front, so the next call scans from the
            ' byte right after it.
            If Buffer.Count >= Me.PacketSize Then
                Dim Result() As Byte = New Byte(Me.PacketSize - 1) {}

                Buffer.CopyTo(0, Result, 0, Result.Length)
                Buffer.RemoveRange(0, Result.Length)

                Return Result
            End If
        Catch ex As Exception
            ' On any exception, Debugger.Break is called and execution then falls through to
            ' return Nothing, the same result as an incomplete frame.
            System.Diagnostics.Debugger.Break()
        End Try

        Return Nothing

    End Function

#End Region

End Class
#End Region

End Namespace
