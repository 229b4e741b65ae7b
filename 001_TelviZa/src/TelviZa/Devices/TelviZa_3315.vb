' Decodes frames whose payload sits in the low nibbles of bytes 0 to 8. A mode code selects the
' unit, and a range code selects the scale and prefix. Other bits give overload, sign, battery,
' min/max and auto/AC/DC. PreProcessData gathers bytes from HID reports or the serial stream into
' Buffer and returns only every second complete frame, tracking this with DoubledFrame across
' calls. ApplyData decodes RawData in a fixed order: checks, digits, mode, overload and sign,
' UnitValue, flags, then bargraph. CreateInitData builds a setup report for HID connections only.
Imports TelviZa.Connection

Namespace TelviZa.Devices
''' <summary>
''' Decoder for the TelviZa 3315. Frames are 11 bytes ending in CR LF, with data in the low nibble
''' of bytes 0-8. Over HID a frame arrives one byte per report.
''' </summary>
Public NotInheritable Class TelviZa_3315
    Inherits Device
    ''' <summary>
    ''' Collects bytes across PreProcessData calls until a LF closes a frame. Over HID, it gains at
    ''' most one masked byte per report.
    ''' </summary>
    Private Buffer As New List(Of Byte)(16)
    ''' <summary>
    ''' Flips on each complete frame and persists between calls, so frames alternate between
    ''' discarded and returned. Only PreProcessData changes it, and nothing resets it.
    ''' </summary>
    Private DoubledFrame As Boolean

    Sub New(ByVal Data() As Byte)
        MyBase.New(Data)
    End Sub

    Public Overrides Sub ApplyInfo()
        Me.Model = "TelviZa 3315"
        Me.Chipset = "ES51972"
        Me.Type = DeviceType.HandDMM
        Me.Connection = ConnectionType.UsbHid Or ConnectionType.Serial
        ' PacketSize is the same for both connections because HID bytes are reassembled into the
        ' same 11-byte frames.
        Me.PacketSize = 11
        Me.ComSettings = "2400,7,O,1"
        Me.VendorID = &H1A86
        Me.ProductID = &HE008
        Me.Driver = Nothing
    End Sub

    ''' <summary>
    ''' Reads byte 5 for the mode, byte 0 for the range and bytes 1 to 4 for the digits. Byte 6
    ''' gives overload, battery, sign and the alternate-unit bit, byte 7 gives min and max, and byte
    ''' 8 gives auto, AC and DC. A throw part-way leaves the fields already written changed.
    ''' </summary>
    Public Overrides Sub ApplyData()
        'Read values from RawData
        Try
            'Byte 9 is always 0x0D
            If RawData(9) <> &HD Then Throw New UnknownDataException("Byte 9 must be 0x0D!", RawData)

            'Byte 10 is always 0x0A
            If RawData(10) <> &HA Then Throw New UnknownDataException("Byte 10 must be 0x0A!", RawData)

            'Bytes 0 to 8 always have bits 4 to 7 = 0x30
            For I As Integer = 0 To 8
                ' CR and LF fail this test, so a frame shifted by a lost byte is rejected here.
                If (RawData(I) And &HF0) <> &H30 Then Throw New UnknownDataException("Byte " & I & " upper nibble must be 0x30!", RawData)
            Next

            ' The digits come first-most-significant: low nibbles 1, 2, 3, 4 give 1234. A nibble
            ' above 9 is not rejected; it simply adds its weight.
            Primary.RawValue = CType(RawData(1) And &HF, UInt16) * 1000
            Primary.RawValue += CType(RawData(2) And &HF, UInt16) * 100
            Primary.RawValue += CType(RawData(3) And &HF, UInt16) * 10
            Primary.RawValue += CType(RawData(4) And &HF, UInt16)

            ' A digit total of 4000 becomes the UInt16.MaxValue marker, and the sign step then
            ' turns it into infinity the same way as the overload bit.
            If Primary.RawValue = &HFA0 Then
                Primary.RawValue = UInt16.MaxValue
            End If

            ' These are cleared on every frame so that only the diode and continuity modes set
            ' them, and a previous mode cannot leave them on.
            Me.Beep = False
            Me.Diode = False

            'Handle mode byte
            Select Case (RawData(5) And &HF)
                Case &H1
                    'Diode
                    Primary.Unit = "V"
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 1000
                    Primary.DecimalPos = 1
                    Me.Diode = True
                Case &H2
                    'Frequency/RPM mode
                    'Check special unit bit for RPM
                    If (RawData(6) And &H8) = &H8 Then
                        Primary.Unit = "RPM"
                        Select Case (RawData(0) And &HF)
                            Case &H0
                                Primary.Range = ""
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case &H1
                                Primary.Range = ""
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case &H2
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case &H3
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case &H4
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case &H5
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue
                                Primary.DecimalPos = 4
                            Case Else
                                Throw New UnknownDataException("Unknown range!", RawData)
                        End Select
                    Else
                        Primary.Unit = "Hz"
                        Select Case (RawData(0) And &HF)
                            Case &H0
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case &H1
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case &H2
                                Primary.Range = "k"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case &H3
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 1000
                                Primary.DecimalPos = 1
                            Case &H4
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 100
                                Primary.DecimalPos = 2
                            Case &H5
                                Primary.Range = "M"
                                Primary.Value = Primary.RawValue / 10
                                Primary.DecimalPos = 3
                            Case Else
                                Throw New UnknownDataException("Unknown range!", RawData)
                        End Select
                    End If
                Case &H3
                    'Ohm
                    Primary.Unit = ChrW(&H3A9)
                    Select Case (RawData(0) And &HF)
                        Case &H0
                            Primary.Range = ""
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H1
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H2
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case &H3
                            Primary.Range = "k"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H4
                            Primary.Range = "M"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H5
                            Primary.Range = "M"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select
                Case &H4 'Temp
                    If (RawData(6) And &H8) = &H8 Then
                        Primary.Unit = "°C"
                    Else
                        Primary.Unit = "°F"
                    End If

                    Primary.Range = ""
                    Primary.Value = Primary.RawValue
                    Primary.DecimalPos = 4
                Case &H5 'Continuity
                    Primary.Unit = ChrW(&H3A9)
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 10
                    Primary.DecimalPos = 3
                    Me.Beep = True
                Case &H6 'Cap
                    Primary.Unit = "F"
                    Select Case (RawData(0) And &HF)
                        Case &H0
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H1
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case &H2
                            Primary.Range = "n"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H3
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H4
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case &H5
                            Primary.Range = "µ"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H6
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H7
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select
                Case &H9 'mA
                    Primary.Unit = "A"
                    Primary.Range = "m"
                    Select Case (RawData(0) And &HF)
                        Case &H0
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case &H1
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select
                Case &HB
                    Primary.Unit = "V"
                    Primary.Range = ""
                    ' Range starts empty for volts. Only range code 0 switches it to millivolts.
                    Select Case (RawData(0) And &HF)
                        Case &H0
                            Primary.Range = "m"
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H1
                            Primary.Value = Primary.RawValue / 1000
                            Primary.DecimalPos = 1
                        Case &H2
                            Primary.Value = Primary.RawValue / 100
                            Primary.DecimalPos = 2
                        Case &H3
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H4
                            Primary.Value = Primary.RawValue
                            Primary.DecimalPos = 4
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select
                Case &HD 'µA
                    Primary.Unit = "A"
                    Primary.Range = "µ"
                    Select Case (RawData(0) And &HF)
                        Case &H0
                            Primary.Value = Primary.RawValue / 10
                            Primary.DecimalPos = 3
                        Case &H1
                            Primary.Value = Primary.RawValue
                            Primary.DecimalPos = 4
                        Case Else
                            Throw New UnknownDataException("Unknown range!", RawData)
                    End Select
                Case &HF
                    Primary.Unit = "A"
                    Primary.Range = ""
                    Primary.Value = Primary.RawValue / 100
                    Primary.DecimalPos = 2
                Case Else
                    Throw New UnknownDataException("Unknown unit!", RawData)
            End Select
            'Overload
            If (RawData(6) And 1) = 1 Then
                Primary.RawValue = UInt16.MaxValue
            End If

            'Flip the sign if the sign bit is set
            If (RawData(6) And 4) = 4 Then
                If Primary.RawValue = UInt16.MaxValue Then
                    Primary.Value = Double.NegativeInfinity
                Else
                    Primary.Value = Primary.Value * -1
                End If
            ElseIf (Primary.RawValue = UInt16.MaxValue) Then
                Primary.Value = Double.PositiveInfinity
            End If

            'Calculate unitvalue
            Select Case Primary.Range
                Case "n"
                    Primary.UnitValue = Primary.Value / 1000000000
                Case "µ"
                    Primary.UnitValue = Primary.Value / 1000000
                Case "m"
                    Primary.UnitValue = Primary.Value / 1000
                Case ""
                    Primary.UnitValue = Primary.Value
                Case "k"
                    Primary.UnitValue = Primary.Value * 1000
                Case "M"
                    Primary.UnitValue = Primary.Value * 1000000
                Case Else
                    Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
            End Select

            Me.Batt = (RawData(6) And 2) <> 0

            Me.Min = (RawData(7) And 4) <> 0
            Me.Max = (RawData(7) And 8) <> 0

            Me.Auto = (RawData(8) And 2) <> 0
            Me.AC = (RawData(8) And 4) <> 0
            Me.DC = (RawData(8) And 8) <> 0

            Me.TRMS = False

            'Bargraph value
            If Primary.Value < 0 Then
                Bargraph = CType(Primary.RawValue \ 100, Integer) * -1
            Else
                Bargraph = CType(Primary.RawValue \ 100, Integer)
            End If

            Me.BargraphVisible = (Primary.Unit = "V" AndAlso Not Me.Diode) OrElse Primary.Unit = ChrW(&H3A9) OrElse Primary.Unit = "A"
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next complete frame or Nothing. Serial appends raw bytes to Buffer, while HID
    ''' adds at most one byte per report. Buffer is then scanned for the first LF.
    ''' </summary>
    Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
        Dim Packet() As Byte

        'Add data to the buffer
        If (TypeOf App.Connection Is TelviZa.Connection.UsbHid) Then
            ' Byte 1 gives the report kind. &HF0 reports add nothing, &HF1 reports carry one frame
            ' byte in byte 2 with bit 7 cleared, and any other kind throws. Each report therefore
            ' needs at least three bytes.
            Select Case Data(1)
                Case &HF0
                Case &HF1
                    Buffer.Add(CType(Data(2) And &H7F, Byte))
                Case Else
                    Throw New UnknownDataException("Unknown data received!", Data)
            End Select
        Else
            Buffer.AddRange(Data)
        End If

        For I As Integer = 0 To Buffer.Count - 1
            If Buffer(I) = &HA Then
                ' A LF found before PacketSize bytes have gathered ends a partial frame.
                ' Everything through it is dropped, and DoubledFrame is left unchanged.
                If (I + 1 < Me.PacketSize) Then
                    'remove data and continue
                    Buffer.RemoveRange(0, I + 1)
                    Return Nothing
                Else
                    'we found a final packet
                    Me.DoubledFrame = Not Me.DoubledFrame

                    ' The toggle starts False, so the first complete frame is discarded, the
                    ' second returned, and so on alternately. Discarding removes the frame with
                    ' its LF and ends the scan, since the buffer has shrunk under the loop.
                    If Not Me.DoubledFrame Then
                        'we found our packet
                        Packet = New Byte((Me.PacketSize - 1)) {}
                        ' Copies the PacketSize bytes that end at the LF, so stray bytes ahead of
                        ' the frame are skipped. With 3 extra bytes, the LF sits at I = 13 and the
                        ' copy starts at 3.
                        Buffer.CopyTo(I + 1 - Packet.Length, Packet, 0, Packet.Length)

                        'remove data from the buffer
                        Buffer.RemoveRange(0, I + 1)

                        Return Packet
                    Else
                        'do not use that packet, but remove frame from buffer
                        Buffer.RemoveRange(0, I + 1)
                        Return Nothing
                    End If
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a 6-byte report for HID connections and returns Nothing otherwise. Bytes 1 to 4 hold
    ''' a 32-bit integer with the least significant byte first, byte 5 is 3 and byte 0 stays 0.
    ''' </summary>
    Public Overrides Function CreateInitData() As Byte()
        'Only send the init packet on USBHIDs
        If TypeOf App.Connection Is TelviZa.Connection.UsbHid Then
            ' The integer is the first comma-separated field of App.Device.ComSettings, not of Me,
            ' parsed with the App.ICul culture. For example, "2400,7,O,1" gives 2400 = &H960, so
            ' bytes 1 to 4 are &H60, &H09, 0 and 0.
            Dim I As Integer = Integer.Parse(App.Device.ComSettings.Split(New Char(0) {","c})(0), App.ICul)
            Dim Data(5) As Byte

            Data(0) = 0
            Data(1) = CType(I And 255, Byte)
            Data(2) = CType((I >> 8) And 255, Byte)
            Data(3) = CType((I >> 16) And 255, Byte)
            Data(4) = CType((I >> 24), Byte)
            Data(5) = 3

            Return Data
        Else
            Return Nothing
        End If
    End Function
End Class
End Namespace
