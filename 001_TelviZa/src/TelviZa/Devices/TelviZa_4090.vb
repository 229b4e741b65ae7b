' Turns the 14-byte ASCII frames of the TelviZa 4090 bench meter into readings on the shared
' Device fields. PreProcessData collects incoming serial chunks in Buffer and cuts out the
' PacketSize bytes that end at a line feed. ApplyData decodes a frame held in RawData. It checks
' the frame, builds a five-digit count from bytes 1 to 5, and picks the unit and divisor from
' function byte 6 and range byte 0. It then applies the sign, overload and status bits and derives
' UnitValue and the bargraph. PreProcessData reads PacketSize, which ApplyInfo sets to 14, so
' framing only yields 14-byte packets once ApplyInfo has run.
Namespace TelviZa.Devices

    ''' <summary>
    ''' Telviza4090 device class.
    ''' </summary>
    Public NotInheritable Class TelviZa_4090
        Inherits Devices.Device

#Region "Variable Declarations"
        ''' <summary>
        ''' Holds received bytes across PreProcessData calls until a line feed completes a frame;
        ''' each instance keeps its own list, and 16 is only the starting capacity.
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
            Me.Model = "TelviZa 4090"
            Me.Chipset = "(not set)"
            Me.Type = DeviceType.TableDMM
            MyBase.Connection = ConnectionType.Serial
            ' Frame length that PreProcessData cuts out; ApplyData reads bytes 0 to 13 of it.
            Me.PacketSize = 14
            Me.ComSettings = "19230,7,O,1" '19230 baud, 7 bits, odd parity, 1 stop bit
            ' The installer follows the bitness of Windows, not of this process.
            If Environment.Is64BitOperatingSystem Then
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4090"), "CP210xVCPInstaller_x64.exe")
            Else
                Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4090"), "CP210xVCPInstaller_x86.exe")
            End If
        End Sub

        ''' <summary>
        ''' Applys measured values, etc.
        ''' </summary>
        Public Overrides Sub ApplyData()
            Try
                ' A valid frame ends in CR LF and every other byte lies in 0x30 to 0x3F, so a
                ' misaligned or corrupted frame is rejected before any reading field is written.
                If RawData(12) <> &HD Then Throw New UnknownDataException("Byte 12 must be 0x0D!", RawData)
                If RawData(13) <> &HA Then Throw New UnknownDataException("Byte 13 must be 0x0A!", RawData)
                For i = 0 To 11
                    If (RawData(i) And &HF0) <> &H30 Then _
                        Throw New UnknownDataException("Byte " & i & " upper nibble must be 0x30!", RawData)
                Next
                ' Bytes 1 to 5 are decimal digits, most significant first, and their low nibbles
                ' give a count: '1','2','3','4','5' gives 12345. CUShort throws OverflowException
                ' for any term above 65535, so a leading digit of 7 or more aborts the decode.
                Primary.RawValue = CUShort((RawData(1) And &HF) * 10000)
                Primary.RawValue += CUShort((RawData(2) And &HF) * 1000)
                Primary.RawValue += CUShort((RawData(3) And &HF) * 100)
                Primary.RawValue += CUShort((RawData(4) And &HF) * 10)
                Primary.RawValue += (RawData(5) And &HF)
                ' Byte 6 chooses the function, and in modes with several ranges byte 0 chooses the
                ' prefix and divisor. For DecimalPos n from 1 to 4 the divisor is 10^(5 − n), so
                ' DecimalPos counts the digits left of the point: 12345 with DecimalPos 2 reads
                ' 12.345.
                Select Case RawData(6)
                    Case &H30 ' Ampere DC
                        Primary.Unit = "A"
                        Primary.Range = ""

                        Primary.DecimalPos = 2
                        Primary.Value = Primary.RawValue / 1000
                    Case &H31 ' Volt DC
                        Primary.Unit = "V"
                        Primary.Range = ""
                        Primary.DecimalPos = 1
                        Primary.Value = Primary.RawValue / 10000
                        ' This function raises Diode, which the BargraphVisible test at the end
                        ' uses to hide the bar for voltage.
                        Diode = True
                    Case &H32 ' Hz / Duty Cycle
                        ' Bit 3 of byte 7 switches this function between frequency and duty cycle;
                        ' the same bit picks °F over °C in the temperature mode.
                        If (RawData(7) And &H8) = 0 Then
                            Primary.Unit = "Hz"
                            ' Range bytes 0x30 to 0x37 step up by decades: 0x33 with count 12345
                            ' gives 12.345 kHz, which later becomes a UnitValue of 12345 Hz.
                            Select Case RawData(0)
                                Case &H30
                                    Primary.Range = ""
                                    Primary.DecimalPos = 2
                                    Primary.Value = Primary.RawValue / 1000
                                Case &H31
                                    Primary.Range = ""
                                    Primary.DecimalPos = 3

                                    Primary.Value = Primary.RawValue / 100
                                Case &H32
                                    Primary.Range = "k"

                                    Primary.DecimalPos = 1

                                    Primary.Value = Primary.RawValue / 10000
                                Case &H33
                                    Primary.Range = "k"

                                    Primary.DecimalPos = 2
                                    Primary.Value = Primary.RawValue / 1000
                                Case &H34
                                    Primary.Range = "k"
                                    Primary.DecimalPos = 3
                                    Primary.Value = Primary.RawValue / 100
                                Case &H35
                                    Primary.Range = "M"
                                    Primary.DecimalPos = 1
                                    Primary.Value = Primary.RawValue / 10000
                                Case &H36
                                    Primary.Range = "M"
                                    Primary.DecimalPos = 2
                                    Primary.Value = Primary.RawValue / 1000
                                Case &H37
                                    Primary.Range = "M"
                                    Primary.DecimalPos = 3
                                    Primary.Value = Primary.RawValue / 100
                                Case Else
                                    Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                            End Select
                        Else
                            ' This branch assigns no Range, so duty cycle keeps whatever Range
                            ' Primary already held; a count of 00500 reads 50.0 %.
                            Primary.Unit = "%"
                            Primary.DecimalPos = 4
                            Primary.Value = Primary.RawValue / 10
                        End If
                    Case &H33 ' Resistance
                        Primary.Unit = "Ω"
                        ' Resistance ranges run from 0x30 in plain ohms through three k steps and
                        ' three M steps: 0x34 with count 01234 gives 0.1234 MΩ.
                        Select Case RawData(0)
                            Case &H30
                                Primary.Range = ""
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H31
                                Primary.Range = "k"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H32
                                Primary.Range = "k"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H33
                                Primary.Range = "k"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H34
                                Primary.Range = "M"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H35
                                Primary.Range = "M"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H36
                                Primary.Range = "M"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Case &H34 ' Temperature
                        ' The count is treated as tenths of a Celsius degree; the °F unit only
                        ' marks the reading for conversion further down.
                        If ((RawData(7) And &H8) = 0) Then
                            Primary.Unit = "°C"
                        Else
                            Primary.Unit = "°F"
                        End If
                        Primary.Range = ""
                        Primary.DecimalPos = 4
                        Primary.Value = Primary.RawValue / 10
                    Case &H35 ' Diode / Continuity
                        Primary.Unit = "Ω"
                        Primary.Range = ""
                        Primary.DecimalPos = 3
                        Primary.Value = Primary.RawValue / 100
                        ' Continuity mode raises Beep. This method, like Diode and Batt, only ever
                        ' sets it to True and never clears it.
                        Beep = True
                    Case &H36 ' Capacity
                        Primary.Unit = "F"
                        Select Case RawData(0)
                            Case &H30
                                Primary.Range = "n"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H31
                                Primary.Range = "n"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H32
                                Primary.Range = "µ"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H33
                                Primary.Range = "µ"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H34
                                Primary.Range = "µ"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H35
                                Primary.Range = "m"
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H36
                                Primary.Range = "m"
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H37
                                Primary.Range = "m"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    ' This mode keeps plain amperes for every range and only moves the decimal
                    ' point; range 0x34 uses the count unscaled, with DecimalPos 0.
                    Case &H39 ' DC Current 200A
                        Primary.Unit = "A"
                        Primary.Range = ""
                        Select Case RawData(0)
                            Case &H30
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H31
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H32
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H33
                                Primary.DecimalPos = 4
                                Primary.Value = Primary.RawValue / 10
                            Case &H34
                                Primary.DecimalPos = 0
                                Primary.Value = Primary.RawValue
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Case &H3B ' Voltage  DC
                        Primary.Unit = "V"
                        ' Range 0x34 is the only millivolt step and uses the same divisor as 0x32.
                        Select Case RawData(0)
                            Case &H30
                                Primary.Range = ""
                                Primary.DecimalPos = 1
                                Primary.Value = Primary.RawValue / 10000
                            Case &H31
                                Primary.Range = ""
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H32
                                Primary.Range = ""
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H33
                                Primary.Range = ""
                                Primary.DecimalPos = 4
                                Primary.Value = Primary.RawValue / 10
                            Case &H34
                                Primary.Range = "m"
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Case &H3D ' Current DC
                        Primary.Unit = "A"
                        Primary.Range = "µ"
                        ' The two microampere ranges differ only in the divisor: 100 for 0x30 and
                        ' 10 for 0x31.
                        Select Case RawData(0)
                            Case &H30
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case &H31
                                Primary.DecimalPos = 4
                                Primary.Value = Primary.RawValue / 10
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Case &H3F ' Current DC
                        Primary.Unit = "A"
                        Primary.Range = "m"
                        ' The two milliampere ranges use divisors of 1000 for 0x30 and 100 for
                        ' 0x31.
                        Select Case RawData(0)
                            Case &H30
                                Primary.DecimalPos = 2
                                Primary.Value = Primary.RawValue / 1000
                            Case &H31
                                Primary.DecimalPos = 3
                                Primary.Value = Primary.RawValue / 100
                            Case Else
                                Throw New UnknownDataException("Unknown range byte: 0x" & RawData(0).ToString("X2", App.ICul), RawData)
                        End Select
                    Case Else ' Unknown function value
                        ' An unlisted function code ends the decode here, while Primary.RawValue
                        ' keeps the count already assigned above.
                        Throw New UnknownDataException("Unknown function byte: 0x" & RawData(6).ToString("X2", App.ICul), RawData)
                End Select
                ' Sign, low battery and overload sit in the low bits of byte 7 and are applied
                ' after scaling, so they hold for every function.
                If (RawData(7) And &H4) <> 0 Then Primary.Value *= -1 ' Negative Value
                If (RawData(7) And &H2) <> 0 Then Batt = True ' Low Batt OL Indicator
                ' Overload replaces the reading with infinity, signed by the same negative bit,
                ' and pins RawValue at 65535.
                If ((RawData(7) And &H1) <> 0) OrElse ((RawData(9) And &H100) <> 0) Then
                    Primary.RawValue = 65535
                    If (RawData(7) And &H4) <> 0 Then Primary.Value = Double.NegativeInfinity Else Primary.Value = Double.PositiveInfinity
                End If
                ' Converts the Celsius reading to Fahrenheit, rounding Value to one decimal and
                ' rounding the tenths count up: a count of 250 (25.0 °C) becomes 77.0 °F and a
                ' RawValue of 770.
                If Primary.Unit = "°F" AndAlso App.IsNumeric(Primary.Value) Then ' Convert C to F
                    Primary.Value = Math.Round((Primary.Value * 1.8) + 32, 1)
                    Primary.RawValue = CUShort(Math.Ceiling(((Primary.RawValue / 10) * 1.8 + 32) * 10))
                End If

                ' Status flags come from bits 3 to 1 of bytes 8, 10 and 11, and TRMS simply
                ' mirrors AC.
                Max = ((RawData(8) And 8) <> 0)
                Min = ((RawData(8) And 4) <> 0)
                REL = ((RawData(8) And 2) <> 0)
                DC = ((RawData(10) And 8) <> 0)
                AC = ((RawData(10) And 4) <> 0)
                Auto = ((RawData(10) And 2) <> 0)
                Hold = ((RawData(11) And 2) <> 0)
                TRMS = AC

                ' UnitValue is Value in base units, scaled by the prefix in Range: 4.7 with Range
                ' "µ" gives 0.0000047. A Range outside these six throws.
                Select Case Primary.Range
                    Case "n" : Primary.UnitValue = Primary.Value / 1000000000.0
                    Case "µ" : Primary.UnitValue = Primary.Value / 1000000.0
                    Case "m" : Primary.UnitValue = Primary.Value / 1000.0
                    Case "" : Primary.UnitValue = Primary.Value
                    Case "k" : Primary.UnitValue = Primary.Value * 1000.0
                    Case "M" : Primary.UnitValue = Primary.Value * 1000000.0
                    Case Else : Throw New UnknownDataException("Unknown range detected: " & Primary.Range)
                End Select

                ' The bar is the count in thousands, carrying the sign of Value: 12345 shows 12, a
                ' negative 12345 shows -12, and the overload count 65535 shows ±65.
                If Primary.Value < 0 Then
                    Me.Bargraph = CInt(Primary.RawValue \ 1000) * -1
                Else
                    Me.Bargraph = CInt(Primary.RawValue \ 1000)
                End If

                ' Only voltage, resistance, current and frequency readings show the bar, and
                ' voltage is excluded while Diode is set.
                Me.BargraphVisible = (Primary.Unit = "V" AndAlso Me.Diode = False) OrElse _
                    (Primary.Unit = "Ω") OrElse (Primary.Unit = "A") OrElse (Primary.Unit = "Hz")
            Catch ex As Exception
                ' Throw without an argument rethrows the caught exception with its original stack
                ' trace.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Processes the raw data packet to clinp to packet size needed and removes unwanted noise in the packet
        ''' </summary>
        ''' <param name="Data">byte packet received from com port</param>
        Public Overrides Function PreProcessData(ByVal Data As Byte()) As Byte()
            ' Each call appends the new chunk and returns at most one frame. Bytes after the first
            ' line feed stay buffered, so frames that arrive together come out one per call.
            Buffer.AddRange(Data)
            For i = 0 To Buffer.Count - 1
                If Buffer(i) = &HA Then
                    ' Fewer than PacketSize bytes up to and including this line feed cannot form a
                    ' frame, so they are dropped: with PacketSize 14, a line feed at index 9
                    ' discards 10 bytes.
                    If i + 1 < Me.PacketSize Then ' Delete unusable packet
                        Buffer.RemoveRange(0, i + 1)
                        Return Nothing
                    Else
                        ' Otherwise the PacketSize bytes that end at this LF are returned, and
                        ' any bytes in front of them are dropped. ApplyData then rejects them
                        ' unless bytes 12 and 13 are CR LF.
                        Dim Packet(Me.PacketSize - 1) As Byte  ' Delete usable packet and return it
                        ' With 3 stray bytes before a full frame, the line feed sits at index 16,
                        ' so bytes 3 to 16 are copied and all 17 are removed.
                        Buffer.CopyTo(i + 1 - Packet.Length, Packet, 0, Packet.Length)
                        Buffer.RemoveRange(0, i + 1)
                        Return Packet
                    End If
                End If
            Next
            ' Without a line feed the data stays in Buffer and the caller receives Nothing.
            Return Nothing
        End Function
#End Region

    End Class
End Namespace
