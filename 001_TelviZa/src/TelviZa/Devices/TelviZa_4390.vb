' Decodes the 10-byte frames of the TelviZa 4390 handheld meter, whose four digits arrive as
' seven-segment patterns rather than numbers. PreProcessData buffers incoming chunks, aligns on
' the 0xA5 0xA5 header and returns one frame per call. ApplyData checks a frame held in RawData
' and rebuilds the digits through Read7Segment. It then reads the decimal point, sign, unit,
' prefix and status bits, and derives UnitValue and the bargraph. Framing depends on the
' PacketSize of 10 that ApplyInfo sets.
Namespace TelviZa.Devices

    ''' <summary>
    ''' TelviZa4390 device class.
    ''' </summary>
    Public NotInheritable Class TelviZa_4390
        Inherits Devices.Device

#Region "Variable Declarations"
        ''' <summary>
        ''' Bytes carried between PreProcessData calls until a header-aligned frame of PacketSize
        ''' bytes is present.
        ''' </summary>
        Private Buffer As New List(Of Byte)(16)
#End Region

#Region "Constructor / Destructor"
        ''' <summary>
        ''' Initializes a new Device instance
        ''' </summary>
        ''' <param name="Data">byte packet received from com port</param>
        Public Sub New(ByVal Data As Byte())
            MyBase.New(Data)
        End Sub
#End Region

#Region "Functions"
        ''' <summary>
        ''' Applys the meter description
        ''' </summary>
        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 4390"
            Me.Chipset = "(not set)"
            Me.Type = DeviceType.HandDMM
            MyBase.Connection = ConnectionType.Serial
            Me.PacketSize = 10
            Me.ComSettings = "4800,8,N,1" '4800 baude, 8 Bits, No Parity 1 Stop bit
            If Environment.Is64BitOperatingSystem Then
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4390"), "CP210xVCPInstaller_x64.exe")
            Else
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4390"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        ''' <summary>
        ''' Applys measured values, etc.
        ''' </summary>
        Public Overrides Sub ApplyData()
            Try
                If RawData.Length <> PacketSize Then Throw New RankException("RawData packet length must be " & Me.PacketSize & " bytes!")
                If RawData(0) <> &HA5 Then Throw New UnknownDataException("Byte 0 must be 0xA5!", RawData)
                If RawData(1) <> &HA5 Then Throw New UnknownDataException("Byte 1 must be 0xA5!", RawData)

                ' Each digit's pattern is split across two bytes: bits 4 to 6 of one byte plus the
                ' low nibble of the next. If the leading digit has no segment lit, the reading
                ' counts as overload and becomes positive infinity with RawValue 0xFFFF.
                If ((RawData(2) And &H70) Or (RawData(3) And &HF)) = 0 Then
                    Primary.RawValue = &HFFFF
                    Primary.Value = Double.PositiveInfinity
                Else
                    ' Bit 7 is masked off before decoding because it carries the sign or a decimal
                    ' point; digits 1, 2, 3, 4 give a count of 1234.
                    Primary.RawValue = CUShort(Read7Segment(CByte(RawData(2) And &H70 Or RawData(3) And &HF)) * 1000)
                    Primary.RawValue += CUShort(Read7Segment(CByte(RawData(3) And &H70 Or RawData(4) And &HF)) * 100)
                    Primary.RawValue += CUShort(Read7Segment(CByte(RawData(4) And &H70 Or RawData(5) And &HF)) * 10)
                    Primary.RawValue += Read7Segment(CByte(RawData(5) And &H70 Or RawData(6) And &HF))
                    ' The decimal point is a set bit 7 in byte 3, 4 or 5, tested in that order:
                    ' with it in byte 4, 1234 reads 12.34 with DecimalPos 2. With no point, the
                    ' count stays an integer.
                    If RawData(3) > 127 Then
                        Primary.Value = Primary.RawValue / 1000
                        Primary.DecimalPos = 1
                    ElseIf RawData(4) > 127 Then
                        Primary.Value = Primary.RawValue / 100
                        Primary.DecimalPos = 2
                    ElseIf RawData(5) > 127 Then
                        Primary.Value = Primary.RawValue / 10
                        Primary.DecimalPos = 3
                    Else
                        Primary.Value = Primary.RawValue
                        Primary.DecimalPos = 0
                    End If
                    If RawData(2) > 127 Then Primary.Value *= -1 ' Negative Value
                End If

                ' A unit or prefix is assigned only when its bit is set, and later tests overwrite
                ' earlier ones. With two unit bits the last one tested wins; with none, Primary
                ' keeps its previous Unit and Range.
                AC = ((RawData(2) And 8) <> 0)
                DC = ((RawData(2) And 4) <> 0)
                Auto = ((RawData(2) And 2) <> 0)
                If ((RawData(6) And &H80) <> 0) Then Primary.Range = "n"
                If ((RawData(6) And &H40) <> 0) Then Primary.Unit = "Ω"
                REL = ((RawData(6) And &H20) <> 0)
                Hold = ((RawData(6) And &H10) <> 0)

                If ((RawData(7) And &H80) <> 0) Then Primary.Range = "m"
                If ((RawData(7) And &H40) <> 0) Then Primary.Unit = "%"
                If ((RawData(7) And &H20) <> 0) Then Primary.Range = "M"
                Beep = ((RawData(7) And &H10) <> 0)
                If ((RawData(7) And &H8) <> 0) Then Primary.Range = "µ"
                If ((RawData(7) And &H4) <> 0) Then Primary.Unit = "F"
                If ((RawData(7) And &H2) <> 0) Then Primary.Range = "k"
                Diode = ((RawData(7) And &H1) <> 0)

                If ((RawData(8) And &H80) <> 0) Then Primary.Unit = "°F"
                If ((RawData(8) And &H40) <> 0) Then Primary.Unit = "°C"
                If ((RawData(8) And &H8) <> 0) Then Primary.Unit = "A"
                If ((RawData(8) And &H4) <> 0) Then Primary.Unit = "V"
                If ((RawData(8) And &H2) <> 0) Then Primary.Unit = "Hz"
                Batt = ((RawData(8) And &H1) <> 0)

                Min = ((RawData(9) And &H4) <> 0)
                Max = ((RawData(9) And &H2) <> 0)

                TRMS = AC
                ' Scales Value to base units by prefix: 12.34 with Range "k" gives 12340.
                Select Case Primary.Range
                    Case "n" : Primary.UnitValue = Primary.Value / 1000000000.0
                    Case "µ" : Primary.UnitValue = Primary.Value / 1000000.0
                    Case "m" : Primary.UnitValue = Primary.Value / 1000.0
                    Case "" : Primary.UnitValue = Primary.Value
                    Case "k" : Primary.UnitValue = Primary.Value * 1000.0
                    Case "M" : Primary.UnitValue = Primary.Value * 1000000.0
                    Case Else : Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
                End Select

                ' With a four-digit count, dividing by 100 gives a bar of 0 to 99 carrying the
                ' sign of Value: 1234 shows 12.
                If Primary.Value < 0 Then
                    Me.Bargraph = CInt(Primary.RawValue \ 100) * -1
                Else
                    Me.Bargraph = CInt(Primary.RawValue \ 100)
                End If

                Me.BargraphVisible = (Primary.Unit = "V" AndAlso Me.Diode = False) OrElse _
                                (Primary.Unit = "Ω") OrElse (Primary.Unit = "A")

                If Primary.Unit Is Nothing Then Stop
            Catch ex As Exception
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Processes the raw data packet to clinp to packet size needed and removes unwanted noise in the packet
        ''' </summary>
        ''' <param name="Data">byte packet received from com port</param>
        Public Overrides Function PreProcessData(ByVal Data As Byte()) As Byte()
            ' Each call appends the chunk and returns at most one frame, leaving any remaining
            ' bytes buffered.
            Buffer.AddRange(Data)

            ' Bytes before a 0xA5 are dropped one at a time, and a 0xA5 not followed by another is
            ' dropped together with the next byte. For example, 00 A5 12 A5 A5 … loses three bytes
            ' and then frames at the A5 A5 pair.
            While Buffer.Count > 0
                If Buffer(0) = &HA5 Then
                    If Buffer.Count > 1 Then
                        If Buffer(1) = &HA5 Then
                            If Buffer.Count >= PacketSize Then
                                Dim Packet(Me.PacketSize - 1) As Byte
                                Buffer.CopyTo(0, Packet, 0, PacketSize)
                                Buffer.RemoveRange(0, PacketSize)
                                Return Packet
                            Else
                                ' A header with fewer than PacketSize bytes behind it stays at the
                                ' start of the buffer until more data arrives.
                                Exit While '==> Not enough data
                            End If
                        Else
                            Buffer.RemoveRange(0, 2)
                        End If
                    Else
                        Exit While '==> Not enough data
                    End If
                Else
                    Buffer.RemoveAt(0)
                End If
            End While
            Return Nothing
        End Function


        ''' <summary>
        ''' Maps the ten listed segment patterns to digits 0 to 9. Any other value throws
        ''' UnknownDataException with the pattern in decimal, including a blank digit other than the
        ''' leading one.
        ''' </summary>
        Private Function Read7Segment(ByVal Segments As Byte) As Byte
            Select Case Segments
                Case &H7D : Return 0
                Case &H5 : Return 1
                Case &H5B : Return 2
                Case &H1F : Return 3
                Case &H27 : Return 4
                Case &H3E : Return 5
                Case &H7E : Return 6
                Case &H15 : Return 7
                Case &H7F : Return 8
                Case &H3F : Return 9
            End Select
            Throw New UnknownDataException("Unknown / Invalid 7 segment value: " & Segments, RawData)
        End Function

#End Region

    End Class
End Namespace
