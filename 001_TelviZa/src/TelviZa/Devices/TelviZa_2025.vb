' Turns raw meter bytes into a reading on Primary and into the device's mode flags. Each step
' picks its layout from the type of App.Connection. ApplyInfo sets PacketSize from that same test,
' so App.Connection must be set before ApplyInfo runs and must keep its type afterwards.
' PreProcessData builds serial packets in Buffer and passes HID reports through untouched.
' ApplyData then sends RawData to ApplyData_USB or ApplyData_COM, and both fill value, scale,
' prefix, UnitValue, unit, flags and bargraph in the same order.
Imports System.IO
Imports TelviZa.Connection

Namespace TelviZa.Devices
''' <summary>
''' Decoder for the TelviZa 2025. Over HID, 9-byte packets arrive one per report. Over serial,
''' 14-byte packets arrive as a stream ending in CR LF. Both layouts carry the same 32-bit status
''' word, at different byte positions.
''' </summary>
Public NotInheritable Class TelviZa_2025
    Inherits Device
    ''' <summary>
    ''' Keeps serial bytes between PreProcessData calls until a CR LF pair closes a packet. Bytes
    ''' that follow a returned packet stay here for the next call. HID connections never touch it.
    ''' </summary>
    Private Buffer As New List(Of Byte)(16)

    Sub New(ByVal Data() As Byte)
        MyBase.New(Data)
    End Sub

    Public Overrides Sub ApplyInfo()
        Me.Model = "TelviZa 2025"
        Me.Chipset = "FS9922 DMM4"
        Me.Connection = ConnectionType.UsbHid Or ConnectionType.Serial
        Me.Type = DeviceType.HandDMM
        Me.VendorID = &H2571
        Me.ProductID = &H4100
        Me.ComSettings = "2400,8,N,1"

        ' Any connection that is not UsbHid counts as serial. A HID packet is one 9-byte report,
        ' and a serial packet is 14 bytes including its CR LF.
        If TypeOf App.Connection Is UsbHid Then
            Me.PacketSize = 9
        Else
            Me.PacketSize = 14
        End If

        ' The installer follows the bitness of Windows, not of this process.
        If Not Environment.Is64BitOperatingSystem Then
            Me.Driver = Path.Combine(Path.Combine("Driver", "TelviZa_2025"), "CP210xVCPInstaller_x86.exe")
        Else
            Me.Driver = Path.Combine(Path.Combine("Driver", "TelviZa_2025"), "CP210xVCPInstaller_x64.exe")
        End If
    End Sub

    Public Overrides Sub ApplyData()
        If TypeOf App.Connection Is UsbHid Then
            ApplyData_USB()
        Else
            ApplyData_COM()
        End If
    End Sub

    ''' <summary>
    ''' Returns one complete packet or Nothing. A HID report already is a packet and comes back
    ''' unchanged. Serial bytes are appended to Buffer, and the buffer is scanned for the first CR
    ''' LF pair; until one arrives, each call returns Nothing.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
        Dim Packet() As Byte

        If TypeOf App.Connection Is TelviZa.Connection.UsbHid Then
            Return Data
        End If

        Buffer.AddRange(Data)

        ' The scan starts at 1 so each index is paired with the byte before it. For example, a
        ' frame with CR at 12 and LF at 13 matches at I = 13, and since I + 1 = 14 is not below
        ' PacketSize, the frame is accepted.
        For I As Integer = 1 To Buffer.Count - 1
            If Buffer(I - 1) = 13 AndAlso Buffer(I) = 10 Then
                ' A CR LF that ends before PacketSize bytes marks a fragment. Everything through
                ' the LF is dropped, and any later bytes wait for the next call.
                If I + 1 < Me.PacketSize Then
                    'remove data and continue
                    Buffer.RemoveRange(0, I + 1)
                    Return Nothing
                Else
                    'we found our packet
                    Packet = New Byte((Me.PacketSize - 1)) {}
                    ' Copies the first PacketSize bytes of the buffer. After a dropped fragment,
                    ' the buffer starts right after a LF.
                    Buffer.CopyTo(0, Packet, 0, Packet.Length)

                    'remove data from the buffer
                    Buffer.RemoveRange(0, Packet.Length)

                    Return Packet
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Reads one 9-byte HID packet. Byte 1 holds the sign and the decimal code, bytes 2 and 3 hold
    ''' four packed decimal digits, bytes 4 to 7 hold the status word and byte 8 holds the bargraph.
    ''' A throw part-way leaves the fields already written changed.
    ''' </summary>
    Private Sub ApplyData_USB()
        'Read values from RawData
        Dim Status As UInteger
        Try
            'Packet length
            If RawData.Length <> Me.PacketSize Then Throw New RankException("RawData packet length must be " & Me.PacketSize & " bytes!")

            'Byte 0 is always 0x00
            If RawData(0) <> &H0 Then Throw New UnknownDataException("Byte 0 must be 0x00!", RawData)

            'Primary display value
            If (RawData(2) = &H4F And RawData(3) = &H4C) Then
                'OL (Overload)
                Primary.RawValue = UInt16.MaxValue
            Else
                ' Each nibble is one decimal digit, so &H12 and &H34 give 1*1000 + 2*100 + 3*10 +
                ' 4 = 1234. Even all-F nibbles reach only 16665, so the UInt16.MaxValue overload
                ' marker can never come from real digits.
                Primary.RawValue = CType(((RawData(2) And &HF0) >> 4) * 1000, UInt16)
                Primary.RawValue += CType((RawData(2) And &HF) * 100, UInt16)
                Primary.RawValue += CType(((RawData(3) And &HF0) >> 4) * 10, UInt16)
                Primary.RawValue += CType((RawData(3) And &HF), UInt16)
            End If

            ' The low nibble of byte 1 sets the scale, and DecimalPos counts the digits before the
            ' point. For example, 1234 with nibble 2 gives 12.34 and DecimalPos 2. On overload,
            ' the scaled 65535 is replaced in the next step.
            Select Case RawData(1) And &HF
                Case &H0 'no decimal
                    Primary.Value = Primary.RawValue
                    Primary.DecimalPos = 0
                Case &H1 '#.###
                    Primary.Value = Primary.RawValue / 1000
                    Primary.DecimalPos = 1
                Case &H2 '##.##
                    Primary.Value = Primary.RawValue / 100
                    Primary.DecimalPos = 2
                Case &H3 '###.#
                    Primary.Value = Primary.RawValue / 10
                    Primary.DecimalPos = 3
                Case &H4 '###.#
                    Primary.Value = Primary.RawValue / 10
                    Primary.DecimalPos = 3
                Case Else
                    Throw New UnknownDataException("Sign/Decimal byte unknown!", RawData)
            End Select

            ' The high nibble of byte 1 must be &HB0 or &HD0. It turns the overload marker into
            ' positive or negative infinity. For any other reading, only &HD0 changes Value.
            Select Case RawData(1) And &HF0
                Case &HB0
                    'Positive
                    If Primary.RawValue = UInt16.MaxValue Then Primary.Value = Double.PositiveInfinity
                Case &HD0
                    'Negative
                    If Primary.RawValue = UInt16.MaxValue Then
                        Primary.Value = Double.NegativeInfinity
                    Else
                        Primary.Value *= -1
                    End If
                Case Else
                    Throw New UnknownDataException("Sign/Decimal byte unknown!", RawData)
            End Select

            'Status bits
            Status = 0
            ' Byte 4 goes in first as the most significant byte. It carries the mode flags in bits
            ' 24 to 29, while byte 7 carries most of the unit bits.
            Status += CUInt(RawData(4)) << 24
            Status += CUInt(RawData(5)) << 16
            Status += CUInt(RawData(6)) << 8
            Status += RawData(7)

            Primary.Range = String.Empty
            ' The mask keeps the five prefix bits, and at most one of them may be set, so a mix
            ' such as &H6000 throws. UnitValue converts to the base unit: 12.34 with &H4000 gives
            ' 0.01234.
            Select Case (Status And &H2F000)
                Case &H0 'none
                    Primary.Range = String.Empty
                    Primary.UnitValue = Primary.Value
                Case &H20000
                    Primary.Range = "n"
                    Primary.UnitValue = Primary.Value / 1000000000
                Case &H8000
                    Primary.Range = "µ"
                    Primary.UnitValue = Primary.Value / 1000000
                Case &H4000
                    Primary.Range = "m"
                    Primary.UnitValue = Primary.Value / 1000
                Case &H2000
                    Primary.Range = "k"
                    Primary.UnitValue = Primary.Value * 1000
                Case &H1000
                    Primary.Range = "M"
                    Primary.UnitValue = Primary.Value * 1000000
                Case Else
                    Throw New UnknownDataException("Unknown range!", RawData)
            End Select

            ' Exactly one of the nine unit bits must be set. No bit, or two bits together, throws,
            ' so a successful decode always sets Unit.
            Select Case (Status And &H2FF)
                Case &H200
                    Primary.Unit = "%"
                Case &H80
                    Primary.Unit = "V"
                Case &H40
                    Primary.Unit = "A"
                Case &H20
                    Primary.Unit = "Ω"
                Case &H10
                    Primary.Unit = "hFE"
                Case &H8
                    Primary.Unit = "Hz"
                Case &H4
                    Primary.Unit = "F"
                Case &H2
                    Primary.Unit = "°C"
                Case &H1
                    Primary.Unit = "°F"
                Case Else
                    Throw New UnknownDataException("Unknown unit!", RawData)
            End Select

            Me.Auto = CBool(Status And &H20000000)
            Me.DC = CBool(Status And &H10000000)
            Me.AC = CBool(Status And &H8000000)
            Me.REL = CBool(Status And &H4000000)
            Me.Hold = CBool(Status And &H2000000)
            Me.BPN = CBool(Status And &H1000000)
            Me.Max = CBool(Status And &H200000)
            Me.Min = CBool(Status And &H100000)
            Me.Batt = CBool(Status And &H40000)
            Me.Beep = CBool(Status And &H800)
            Me.Diode = CBool(Status And &H400)
            Me.TRMS = False

            'Bargraph value
            If RawData(8) >= &H80 Then
                ' Bit 7 is the bargraph sign and the low six bits its length, with bit 6 ignored.
                ' &H85 gives -5, and &H3F gives 63, which the clamp below cuts to 61.
                Me.Bargraph = (RawData(8) And &H3F) * -1
            Else
                Me.Bargraph = (RawData(8) And &H3F)
            End If

            If Me.Bargraph < -61 Then Me.Bargraph = -61
            If Me.Bargraph > 61 Then Me.Bargraph = 61

            Me.BargraphVisible = (Primary.Unit = "V" AndAlso Not Me.Diode) OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads one 14-byte serial frame. It holds an ASCII sign at 0, ASCII digits at 1 to 4, a space
    ''' at 5, the decimal code at 6, the status word at 7 to 10, the bargraph at 11 and CR LF at 12
    ''' and 13. Every framing check runs before Primary gets anything except the default unit.
    ''' </summary>
    Private Sub ApplyData_COM()
        Dim Status As UInteger

        'Default unit
        Primary.Unit = "V"

        'Read values from RawData
        Try
            'Digit byte values are - 0x30 of their actual value

            'Sign byte
            Select Case RawData(0)
                ' The sign byte is only validated here and later used for the direction of
                ' overload. The sign of a normal reading comes from bit 7 of byte 11.
                Case &H2B '+
                Case &H2D '-
                Case Else
                    Throw New UnknownDataException("Sign byte unknown!", RawData)
            End Select

            'Digit bytes
            If (RawData(1) <> &H3F) Then
                ' A digit 1 byte of &H3F marks overload and skips these checks. In that case,
                ' RawValue keeps whatever it held before.
                If (RawData(1) < &H30) OrElse (RawData(1) > &H39) Then Throw New UnknownDataException("Digit 1 byte unknown or invalid!", RawData)
                If (RawData(2) < &H30) OrElse (RawData(2) > &H39) Then Throw New UnknownDataException("Digit 2 byte unknown or invalid!", RawData)
                If (RawData(3) < &H30) OrElse (RawData(3) > &H39) Then Throw New UnknownDataException("Digit 3 byte unknown or invalid!", RawData)
                If (RawData(4) < &H30) OrElse (RawData(4) > &H39) Then Throw New UnknownDataException("Digit 4 byte unknown or invalid!", RawData)
            End If

            'Space byte
            If (RawData(5) <> &H20) Then Throw New UnknownDataException("Space byte wrong!", RawData)

            'Status byte 1
            If ((RawData(7) And &HC0) <> &H0) Then Throw New UnknownDataException("Invalid status byte 1 received!", RawData)

            'End of packet
            If (RawData(12) <> &HD) Then Throw New UnknownDataException("Invalid end of packet received!", RawData)
            If (RawData(13) <> &HA) Then Throw New UnknownDataException("Invalid end of packet received!", RawData)

            'Create primary value
            If RawData(1) <> &H3F Then _
                Primary.RawValue = ((RawData(1) - &H30) * 1000) + ((RawData(2) - &H30) * 100) + ((RawData(3) - &H30) * 10) + ((RawData(4) - &H30) * 1)

            ' The decimal code is an ASCII digit: &H32 turns digits 1234 into 12.34 with
            ' DecimalPos 2. On overload, the scaled result is replaced just below.
            Select Case RawData(6)
                Case &H30
                    'x000
                    Primary.Value = Primary.RawValue
                    Primary.DecimalPos = 0
                Case &H31
                    'x.000
                    Primary.Value = Primary.RawValue / 1000
                    Primary.DecimalPos = 1
                Case &H32
                    'x0.00
                    Primary.Value = Primary.RawValue / 100
                    Primary.DecimalPos = 2
                Case &H33, &H34
                    'x00.0
                    Primary.Value = Primary.RawValue / 10
                    Primary.DecimalPos = 3
                Case Else
                    Throw New UnknownDataException("Decimal byte unknown!", RawData)
            End Select

            'OL
            If (RawData(1) = &H3F) Then
                If (RawData(0) = &H2D) Then
                    Primary.RawValue = Int64.MaxValue
                    Primary.Value = Double.NegativeInfinity
                Else
                    Primary.RawValue = Int64.MaxValue
                    Primary.Value = Double.PositiveInfinity
                End If
            Else
                'Flip the sign if byte 11 has MSB set to 1
                If (RawData(11) >= 128) Then
                    ' This is the same bit that makes the bargraph negative.
                    Primary.Value *= -1
                End If
            End If

            'Get status
            Status = 0
            ' The byte order and bit layout match the HID status word, so the range, unit and flag
            ' masks below are the same as in ApplyData_USB. A change to one must be mirrored in
            ' the other.
            Status += CUInt(RawData(7)) << 24
            Status += CUInt(RawData(8)) << 16
            Status += CUInt(RawData(9)) << 8
            Status += RawData(10)

            'Range
            Primary.Range = String.Empty
            Select Case (Status And &H2F000)
                Case &H0 'none
                    Primary.Range = String.Empty
                    Primary.UnitValue = Primary.Value
                Case &H20000
                    Primary.Range = "n"
                    Primary.UnitValue = Primary.Value / 1000000000
                Case &H8000
                    Primary.Range = "µ"
                    Primary.UnitValue = Primary.Value / 1000000
                Case &H4000
                    Primary.Range = "m"
                    Primary.UnitValue = Primary.Value / 1000
                Case &H2000
                    Primary.Range = "k"
                    Primary.UnitValue = Primary.Value * 1000
                Case &H1000
                    Primary.Range = "M"
                    Primary.UnitValue = Primary.Value * 1000000
                Case Else
                    Throw New UnknownDataException("Unknown range!", RawData)
            End Select

            'Unit
            Select Case (Status And &H2FF)
                Case &H200
                    Primary.Unit = "%"
                Case &H80
                    Primary.Unit = "V"
                Case &H40
                    Primary.Unit = "A"
                Case &H20
                    Primary.Unit = "Ω"
                Case &H10
                    Primary.Unit = "hFE"
                Case &H8
                    Primary.Unit = "Hz"
                Case &H4
                    Primary.Unit = "F"
                Case &H2
                    Primary.Unit = "°C"
                Case &H1
                    Primary.Unit = "°F"
                Case Else
                    Throw New UnknownDataException("Unknown unit!", RawData)
            End Select

            Me.Auto = CBool(Status And &H20000000)
            Me.DC = CBool(Status And &H10000000)
            Me.AC = CBool(Status And &H8000000)
            Me.REL = CBool(Status And &H4000000)
            Me.Hold = CBool(Status And &H2000000)
            Me.BPN = CBool(Status And &H1000000)
            Me.Max = CBool(Status And &H200000)
            Me.Min = CBool(Status And &H100000)
            Me.Batt = CBool(Status And &H40000)
            Me.Beep = CBool(Status And &H800)
            Me.Diode = CBool(Status And &H400)
            Me.TRMS = False

            'Bargraph value
            If (RawData(11) >= &H80) Then
                ' Byte 11 takes the place of HID byte 8 and is clamped to ±61 the same way.
                Me.Bargraph = (RawData(11) And &H3F) * -1
            Else
                Me.Bargraph = (RawData(11) And &H3F)
            End If

            If Me.Bargraph < -61 Then Me.Bargraph = -61
            If Me.Bargraph > 61 Then Me.Bargraph = 61

            Me.BargraphVisible = (Primary.Unit = "V" AndAlso Not Me.Diode) OrElse Primary.Unit = "Ω" OrElse Primary.Unit = "A"
        Catch ex As Exception
            Throw
        End Try
    End Sub
End Class
End Namespace
