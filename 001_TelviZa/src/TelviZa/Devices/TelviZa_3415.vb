' Turns the serial byte stream of a handheld meter into readings, where each of the 15 bytes
' mirrors LCD segments in its lower nibble and carries its position, 1 to 15, in its upper nibble.
' PreProcessData collects incoming chunks in Buffer and cuts out one checked packet. ApplyData
' then decodes RawData: it builds four seven-segment digits through DecodeDigit and maps the
' remaining bits to flags, prefix and unit. PreProcessData reads PacketSize, which ApplyInfo sets,
' so ApplyInfo has to run before it.
Imports TelviZa.Calc
Imports System.IO

Namespace TelviZa.Devices
    ''' <summary>
    ''' Driver for the TelviZa 3415 handheld meter. Each 15-byte packet carries the LCD segment
    ''' states: a sequence number in each upper nibble and segment bits in each lower nibble.
    ''' </summary>
    Public NotInheritable Class TelviZa_3415
        Inherits Device

        ''' <summary>
        ''' Keeps bytes across PreProcessData calls until a whole packet is present; its initial
        ''' capacity of 16 is just above one packet.
        ''' </summary>
        Private Buffer As List(Of Byte)

        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)

            Buffer = New List(Of Byte)(16)
        End Sub

        ''' <summary>
        ''' PacketSize 15 set here is what PreProcessData uses to size, locate and check packets.
        ''' </summary>
        Public Overrides Sub ApplyInfo()
            Model = "TelviZa 3415"
            Chipset = "(not set)"
            Type = DeviceType.HandDMM
            Connection = ConnectionType.Serial
            PacketSize = 15
            ComSettings = "2400,8,N,1"
            Driver = Path.Combine("Driver", "TelviZa_3415", "PL2303_Prolific_DriverInstaller_v1.10.0.exe")
        End Sub

        ''' <summary>
        ''' Byte 0 holds mode flags, bytes 1 to 8 hold the four digits at two bytes each, and bytes
        ''' 9 to 14 hold annunciators. Range and Unit are only assigned when a bit is set, so a
        ''' later set bit overwrites an earlier one; if byte 12 has both bit 1 and bit 0 set, Unit
        ''' ends as "A".
        ''' </summary>
        Public Overrides Sub ApplyData()
            Try
                Me.Auto = ((RawData(0) And 4) = 4)
                Me.DC = ((RawData(0) And 2) = 2)
                Me.AC = ((RawData(0) And 1) = 1)

                ' When no segment of the leading digit and no sign bit in byte 1 is lit, no digits
                ' are decoded and the reading becomes positive infinity with RawValue 0.
                If ((RawData(1) And 15) = 0) AndAlso ((RawData(2) And 15) = 0) Then
                    Primary.RawValue = 0
                    Primary.Value = Double.PositiveInfinity
                Else
                    ' Digits are read most significant first, so digits 1, 2, 3, 4 give RawValue
                    ' 1234.
                    Primary.RawValue = DecodeDigit(0) * 1000US
                    Primary.RawValue += DecodeDigit(1) * 100US
                    Primary.RawValue += DecodeDigit(2) * 10US
                    Primary.RawValue += DecodeDigit(3)

                    ' The decimal point bits sit in bit 0 of bytes 3, 5 and 7 and are tested in
                    ' that order, so only the first one set counts; with byte 5 set, 1234 becomes
                    ' 12.34 and DecimalPos is 2.
                    If (RawData(3) And 1) = 1 Then
                        Primary.DecimalPos = 1
                        Primary.Value = Primary.RawValue / 1000.0
                    ElseIf (RawData(5) And 1) = 1 Then
                        Primary.DecimalPos = 2
                        Primary.Value = Primary.RawValue / 100.0
                    ElseIf (RawData(7) And 1) = 1 Then
                        Primary.DecimalPos = 3
                        Primary.Value = Primary.RawValue / 10.0
                    Else
                        Primary.DecimalPos = 0
                        Primary.Value = Primary.RawValue
                    End If

                    ' Bit 0 of byte 1 is the minus sign and is applied after scaling.
                    If (RawData(1) And 1) = 1 Then
                        Primary.Value *= -1
                    End If
                End If

                Me.Diode = ((RawData(9) And 8) = 8)
                If (RawData(9) And 4) = 4 Then Primary.Range = "k"
                If (RawData(9) And 2) = 2 Then Primary.Range = "n"
                If (RawData(9) And 1) = 1 Then Primary.Range = "µ"

                Me.Beep = ((RawData(10) And 8) = 8)
                If (RawData(10) And 4) = 4 Then Primary.Range = "M"
                If (RawData(10) And 2) = 2 Then Primary.Unit = "%"
                If (RawData(10) And 1) = 1 Then Primary.Range = "m"

                Me.Hold = ((RawData(11) And 8) = 8)
                Me.REL = ((RawData(11) And 4) = 4)
                If (RawData(11) And 2) = 2 Then Primary.Unit = "Ω"
                If (RawData(11) And 1) = 1 Then Primary.Unit = "F"

                Me.Batt = ((RawData(12) And 8) = 8)
                If (RawData(12) And 4) = 4 Then Primary.Unit = "Hz"
                If (RawData(12) And 2) = 2 Then Primary.Unit = "V"
                If (RawData(12) And 1) = 1 Then Primary.Unit = "A"

                If (RawData(13) And 2) = 2 Then Primary.Unit = "°C"
                If (RawData(13) And 1) = 1 Then Primary.Unit = "°F"

                Me.Max = ((RawData(14) And 8) = 8)
                Me.Min = ((RawData(14) And 2) = 2)
                Me.APO = ((RawData(14) And 1) = 1)

                ' Converts to the base unit, so 12.34 with "k" gives 12340; any other Range text
                ' throws.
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

                ' No bargraph is decoded for this meter, so it is always reset and hidden.
                Bargraph = 0
                BargraphVisible = False

                ' A packet that set none of the unit bits is rejected here.
                If String.IsNullOrEmpty(Primary.Unit) Then
                    Throw New UnknownDataException("Unit not set!", RawData)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Appends the new chunk and returns one 15-byte packet, or Nothing when none is complete
        ''' or the one found fails its checks.
        ''' </summary>
        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            Buffer.AddRange(Data)

            ' The scan runs backwards from the newest byte that a whole packet can start at, so the
            ' last start byte (upper nibble 0x10) with a whole packet behind it is used and any
            ' bytes in front of it are dropped.
            For i As Integer = Buffer.Count - PacketSize To 0 Step -1
                If (Buffer(i) And 240) = 16 Then ' 0x10
                    'First byte detected

                    If i > 0 Then
                        Buffer.RemoveRange(0, i)
                    End If

                    If Buffer.Count < PacketSize Then
                        Exit For
                    End If

                    Dim Packet(PacketSize - 1) As Byte
                    Buffer.CopyTo(0, Packet, 0, Packet.Length)
                    ' The packet is removed from Buffer before it is checked, so a packet that
                    ' fails is dropped and not scanned again.
                    Buffer.RemoveRange(0, Packet.Length)

                    ' Byte j must carry j+1 in its upper nibble, 0x10 for the first byte up to
                    ' 0xF0 for the last; one mismatch discards the whole packet.
                    For j As Integer = 0 To Packet.Length - 1
                        If (Packet(j) And 240) <> ((j + 1) << 4) Then
                            Return Nothing
                        End If
                    Next

                    ' These are exactly the unit bits ApplyData reads (%, Ω, F, Hz, V, A, °C, °F);
                    ' a packet with none of them is dropped here instead of making ApplyData
                    ' throw.
                    If ((Packet(10) And 2) = 0) AndAlso _
                        ((Packet(11) And 2) = 0) AndAlso _
                        ((Packet(11) And 1) = 0) AndAlso _
                        ((Packet(12) And 4) = 0) AndAlso _
                        ((Packet(12) And 2) = 0) AndAlso _
                        ((Packet(12) And 1) = 0) AndAlso _
                        ((Packet(13) And 2) = 0) AndAlso _
                        ((Packet(13) And 1) = 0) Then

                        Return Nothing
                    End If

                    Return Packet
                End If
            Next

            ' No start byte had a whole packet behind it, or Buffer held fewer than PacketSize
            ' bytes so the loop never ran; Buffer is kept for the next call.
            Return Nothing
        End Function

        ''' <summary>
        ''' Index 0 to 3 reads bytes 1+2*Index and 2+2*Index and builds a mask with segment A in bit
        ''' 0 through G in bit 6. For example, a lit 1 shows B and C, giving 2+4 = &amp;H6, which
        ''' returns 1. Bit 0 of the first byte is not read here, because ApplyData uses it for the
        ''' sign and decimal points. Any other pattern throws, including an unlit digit (mask 0).
        ''' </summary>
        Private Function DecodeDigit(ByVal Index As Integer) As Byte
            Dim Segments As Byte = 0

            If (RawData(1 + Index * 2 + 0) And 8) = 8 Then Segments += 1 '0x01 - A
            If (RawData(1 + Index * 2 + 0) And 4) = 4 Then Segments += 32 '0x20 - F
            If (RawData(1 + Index * 2 + 0) And 2) = 2 Then Segments += 16 '0x10 - E
            If (RawData(1 + Index * 2 + 1) And 8) = 8 Then Segments += 2 '0x02 - B
            If (RawData(1 + Index * 2 + 1) And 4) = 4 Then Segments += 64 '0x40 - G
            If (RawData(1 + Index * 2 + 1) And 2) = 2 Then Segments += 4 '0x04 - C
            If (RawData(1 + Index * 2 + 1) And 1) = 1 Then Segments += 8 '0x08 - D

            Select Case Segments
                Case &H3F
                    Return 0
                Case &H6
                    Return 1
                Case &H5B
                    Return 2
                Case &H4F
                    Return 3
                Case &H66
                    Return 4
                Case &H6D
                    Return 5
                Case &H7D
                    Return 6
                Case &H7
                    Return 7
                Case &H7F
                    Return 8
                Case &H6F
                    Return 9
                Case Else
                    Throw New UnknownDataException("Unknown digit byte! Index " & Index, RawData)
            End Select
        End Function

    End Class
End Namespace
