' Decodes 14-byte packets from an ES51922-based meter: 12 payload bytes followed by CR and LF,
' each byte with odd parity in bit 7. PreProcessData finds the packet end in the raw stream, where
' LF still carries its parity bit. ApplyData checks and strips parity in place, checks the
' framing, and then reads five digits from bytes 1 to 5. From there it takes the function from
' byte 6, the range from byte 0, and status flags from bytes 7 to 11. Because ApplyData clears bit
' 7 of RawData itself, its parity check expects bytes exactly as PreProcessData returns them.
Imports TelviZa.Calc
Imports System.IO

Namespace TelviZa.Devices
    ''' <summary>
    ''' Driver for the TelviZa 3430, which uses the ES51922 chipset. A packet is 12 ASCII-style
    ''' bytes followed by CR LF, and every byte carries an odd-parity bit in bit 7.
    ''' </summary>
    Public NotInheritable Class TelviZa_3430
        Inherits Device

        ''' <summary>
        ''' Keeps bytes across PreProcessData calls until a CR LF terminator with a full packet
        ''' before it appears.
        ''' </summary>
        Private Buffer As List(Of Byte)

        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)

            Buffer = New List(Of Byte)(16)
        End Sub

        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3430"
            Chipset = "ES51922"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.Serial
            ' The 14 bytes are 12 payload bytes plus CR and LF.
            PacketSize = 14
            ComSettings = "19230,8,N,1"

            ' The installer follows the bitness of Windows, not of this process.
            If Environment.Is64BitOperatingSystem Then
                Driver = Path.Combine("Driver", "TelviZa_3430", "CP210xVCPInstaller_x64.exe")
            Else
                Driver = Path.Combine("Driver", "TelviZa_3430", "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        ''' <summary>
        ''' Returns whether bit 7 must be set so that all eight bits hold an odd count of ones. It
        ''' starts True and flips once for each set bit among bits 0 to 6, so True means that count
        ''' is even. For example, 0x30 has two bits set, gives True, and so arrives as 0xB0; 0x0D
        ''' has three, gives False, and arrives unchanged.
        ''' </summary>
        Private Shared Function CalculateParityO7(ByVal Value As Byte) As Boolean
            Dim ret As Boolean = True

            If (Value And 1) <> 0 Then ret = Not ret
            If (Value And 2) <> 0 Then ret = Not ret
            If (Value And 4) <> 0 Then ret = Not ret
            If (Value And 8) <> 0 Then ret = Not ret
            If (Value And 16) <> 0 Then ret = Not ret
            If (Value And 32) <> 0 Then ret = Not ret
            If (Value And 64) <> 0 Then ret = Not ret

            Return ret
        End Function

        Public Overrides Sub ApplyData()

            'Parity Check
            For i As Integer = 0 To RawData.Length - 1
                Dim ParityBitNeeded As Boolean = CalculateParityO7(RawData(i))

                ' Bit 7 must match the computed need exactly; a missing or an extra parity bit in
                ' any byte rejects the whole packet.
                If (ParityBitNeeded AndAlso ((RawData(i) And &H80) = 0)) OrElse
                   (Not ParityBitNeeded AndAlso ((RawData(i) And &H80) <> 0)) Then

                    Throw New UnknownDataException("Wrong parity bit in byte " & i & "!", RawData)
                End If

                'Remove parity bit
                RawData(i) = RawData(i) And &H7F
            Next

            ' After stripping, CR stays 0x0D and the received LF 0x8A becomes 0x0A.
            If RawData(12) <> 13 Then Throw New UnknownDataException("Byte 12 must be 0x0D!", RawData)
            If RawData(13) <> 10 Then Throw New UnknownDataException("Byte 13 must be 0x0A!", RawData)

            ' Payload bytes must lie in 0x30 to 0x3F, so only their lower nibble carries data.
            For i As Integer = 0 To 11
                If (RawData(i) And &HF0) <> &H30 Then throw New UnknownDataException("Byte " & i & " upper nibble must be 0x30!", RawData)
            Next

            ' RawValue is built only when bit 0 of byte 7 is clear; with that bit set it is later
            ' forced to &HFFFF.
            If Not ((RawData(7) And &H1) <> 0) AndAlso ((RawData(9) And &H100) = 0) Then
                'Parse value only when not OL

                Primary.RawValue = (RawData(1) And &HFUS) * 10000US
                ' Bytes 1 to 5 form five digits, most significant first, so lower nibbles 1, 2, 3,
                ' 4, 5 give 12345.
                Primary.RawValue += (RawData(2) And &HFUS) * 1000US
                Primary.RawValue += (RawData(3) And &HFUS) * 100US
                Primary.RawValue += (RawData(4) And &HFUS) * 10US
                Primary.RawValue += (RawData(5) And &HFUI)
            End If

            ' Byte 6 picks the function and byte 0 the range within it. DecimalPos counts the
            ' digits in front of the point, and the divisor matches it: 1 gives /10000, 2 gives
            ' /1000, 3 gives /100 and 4 gives /10. RawValue 12345 with byte 6 = 0x3B and byte 0 =
            ' 0x31 gives 12.345 V. Unknown function or range bytes throw.
            Select Case RawData(6)
                Case &H30
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.DecimalPos = 2
                    Primary.Value = Primary.RawValue / 1000.0
                Case &H31
                    Primary.Unit = "V"
                    Primary.Range = ""
                    Primary.DecimalPos = 1
                    Primary.Value = Primary.RawValue / 10000.0

                    ' Function 0x31 uses one fixed range, so 12345 reads as 1.2345 V, and it sets
                    ' Diode, which later keeps the bargraph hidden.
                    Me.Diode = True
                Case &H32 'Hz
                    ' Bit 3 of byte 7 switches function 0x32 from frequency to percent. The
                    ' percent branch ignores byte 0 and does not assign Range, so 12345 becomes
                    ' 1234.5 %.
                    If (RawData(7) And 8) = 0 Then
                        Primary.Unit = "Hz"

                        Select Case RawData(0)
                            Case &H30
                                Primary.Range = ""
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100.0
                            Case &H31
                                Primary.Range = ""
                                Primary.DecimalPos = 4
                                Primary.Value = Primary.RawValue / 10.0
                            Case &H32
                                Primary.Range = "k"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000.0
                            Case &H33
                                Primary.Range = "k"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000.0
                            Case &H34
                                Primary.Range = "k"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100.0
                            Case &H35
                                Primary.Range = "M"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000.0
                            Case &H36
                                Primary.Range = "M"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000.0
                            Case &H37
                                Primary.Range = "M"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100.0
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Else
                        Primary.Unit = "%"
                        Primary.DecimalPos = 4
                        Primary.Value = Primary.RawValue / 10.0
                    End If
                ' Ohm ranges 0x30 to 0x36 step from Ω through kΩ to MΩ, with 3, then 1, 2, 3, then
                ' 1, 2, 3 digits in front of the point.
                Case &H33 'Ohm
                    Primary.Unit = "Ω"
                    Select Case RawData(0)
                        Case &H30
                            Primary.Range = ""
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H31
                            Primary.Range = "k"
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0
                        Case &H32
                            Primary.Range = "k"
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H33
                            Primary.Range = "k"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H34
                            Primary.Range = "M"
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0
                        Case &H35
                            Primary.Range = "M"
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H36
                            Primary.Range = "M"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                ' Function 0x35 is a single Ω range matching ohm range 0x30, and it also sets
                ' Beep.
                Case &H35
                    Primary.Unit = "Ω"
                    Primary.Range = ""
                    Primary.DecimalPos = 3
                    Primary.Value = Primary.RawValue / 100.0

                    Beep = True
                ' Capacitance ranges 0x30 to 0x37 step through nF, µF and mF, so 12345 with range
                ' 0x32 reads 1.2345 µF.
                Case &H36
                    Primary.Unit = "F"

                    Select Case RawData(0)
                        Case &H30
                            Primary.Range = "n"
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H31
                            Primary.Range = "n"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H32
                            Primary.Range = "µ"
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0
                        Case &H33
                            Primary.Range = "µ"
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H34
                            Primary.Range = "µ"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H35
                            Primary.Range = "m"
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0
                        Case &H36
                            Primary.Range = "m"
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H37
                            Primary.Range = "m"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                ' Function 0x39 decodes exactly like 0x30: A with two digits in front of the
                ' point.
                Case &H39
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.DecimalPos = 2
                    Primary.Value = Primary.RawValue / 1000.0
                Case &H3b 'V
                    Primary.Unit = "V"
                    Select Case RawData(0)
                        Case &H30
                            Primary.Range = ""
                            Primary.DecimalPos = 1
                            Primary.Value = Primary.RawValue / 10000.0
                        Case &H31
                            Primary.Range = ""
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H32
                            Primary.Range = ""
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H33
                            Primary.Range = ""
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0
                        Case &H34
                            Primary.Range = "m"
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                ' The µA and mA functions each accept only range bytes 0x30 and 0x31.
                Case &H3D
                    Primary.Unit = "A"
                    Primary.Range = "µ"
                    Select Case RawData(0)
                        Case &H30
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case &H31
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10.0
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case &H3f
                    Primary.Unit = "A"
                    Primary.Range = "m"
                    Select Case RawData(0)
                        Case &H30
                            Primary.DecimalPos = 2
                            Primary.Value = Primary.RawValue / 1000.0
                        Case &H31
                            Primary.DecimalPos = 3
                            Primary.Value = Primary.RawValue / 100.0
                        Case Else
                            Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                    End Select
                Case Else
                    Throw New UnknownDataException("Unknown function byte: 0x" & RawData(6).ToString("X2", App.ICul), RawData)
            End Select

            ' The sign in bit 2 of byte 7 is applied after scaling.
            If (RawData(7) And &H4) <> 0 Then Primary.Value *= -1

            ' Batt is only ever set here, never cleared.
            If (RawData(7) And &H2) <> 0 Then Batt = True

            'OL
            If ((RawData(7) And &H1) <> 0) OrElse ((RawData(9) And &H100) <> 0) Then
                Primary.RawValue = &HFFFFL

                If (RawData(7) And &H4) <> 0 Then
                    Primary.Value = Double.NegativeInfinity
                Else
                    Primary.Value = Double.PositiveInfinity
                End If
            End If

            ' Bytes 8 to 11 carry the status flags, one bit each, and are assigned on every
            ' packet.
            Me.Max = ((RawData(8) And &H8) <> 0)
            Me.Min = ((RawData(8) And &H4) <> 0)
            Me.REL = ((RawData(8) And &H2) <> 0)

            Me.PMax = ((RawData(9) And &H4) <> 0)
            Me.PMin = ((RawData(9) And &H2) <> 0)

            Me.DC = ((RawData(10) And &H8) <> 0)
            Me.AC = ((RawData(10) And &H4) <> 0)
            Me.Auto = ((RawData(10) And &H2) <> 0)

            Me.Hold = ((RawData(11) And &H2) <> 0)

            ' TRMS simply mirrors the AC flag.
            Me.TRMS = Me.AC

            ' Converts to the base unit, so 1.2345 with "k" gives 1234.5 and 12.345 with "m" gives
            ' 0.012345; any other Range text throws.
            Select Case Primary.Range
                Case "n"
                    Primary.UnitValue = Primary.Value / 1000000000
                Case "µ"
                    Primary.UnitValue = Primary.Value / 1000000
                Case "m"
                    Primary.UnitValue = Primary.Value / 1000.0
                Case ""
                    Primary.UnitValue = Primary.Value
                Case "k"
                    Primary.UnitValue = Primary.Value * 1000.0
                Case "M"
                    Primary.UnitValue = Primary.Value * 1000000
                Case Else
                    Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
            End Select

            ' The bargraph is RawValue divided by 500 with integer division and takes the
            ' reading's sign, so 12345 gives 24, or -24 for a negative reading.
            If Primary.Value < 0.0 Then
                Bargraph = (Primary.RawValue \ 500) * -1
            Else
                Bargraph = (Primary.RawValue \ 500)
            End If

            ' The bargraph shows only for voltage outside diode mode, for resistance and for
            ' current; it stays hidden for Hz, %, F and values where no unit was set.
            BargraphVisible = (Primary.Unit = "V" AndAlso Not Diode) OrElse _
                (Primary.Unit = "Ω") OrElse _
                (Primary.Unit = "A")
        End Sub

        ''' <summary>
        ''' Returns the 14 bytes that end at the first terminator in Buffer, or Nothing. The LF is
        ''' matched as 138 (0x8A) because 0x0A has two bits set and odd parity adds bit 7, while CR
        ''' 0x0D already has three bits set and arrives unchanged.
        ''' </summary>
        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            Buffer.AddRange(Data)

            'Search for CR(13)/LF(138)
            For i As Integer = 1 To Buffer.Count - 1
                ' i is the index of the LF, so i+1 bytes run up to and including it. Fewer than
                ' PacketSize of them means a cut-off packet: those bytes are removed and Nothing
                ' is returned, while any bytes after the LF stay for the next call.
                If (Buffer(i - 1) = 13) AndAlso (Buffer(i) = 138) Then
                    'End of packet

                    If i + 1 < PacketSize Then
                        'Not enough data
                        Buffer.RemoveRange(0, i + 1)

                        Return Nothing
                    Else
                        'Enough data
                        'Byte 13 = LF

                        Dim Packet(PacketSize - 1) As Byte
                        ' The packet is the 14 bytes ending at the LF, starting at index i+1-14.
                        ' Older bytes before it are removed with it, and the clear that follows
                        ' also drops any bytes received after the terminator.
                        Buffer.CopyTo(i + 1 - Packet.Length, Packet, 0, Packet.Length)
                        Buffer.RemoveRange(0, i + 1)

                        If Buffer.Count > 0 Then Buffer.Clear()
                        Return Packet
                    End If
                End If
            Next

            ' Without a terminator Buffer is kept whole, so the next chunk can complete the
            ' packet.
            Return Nothing
        End Function

    End Class
End Namespace
