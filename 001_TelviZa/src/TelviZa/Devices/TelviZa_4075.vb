' Drives a bench multimeter over a serial or UDP connection. It builds a remote-control menu,
' turns received text into Primary and Secondary readings, sends query and configuration commands,
' and loads the device's own log files into a DataStore. Received bytes are cleaned by FixData and
' gathered in Buffer by PreProcessData. PreProcessData returns measurement blocks for ApplyData to
' parse from RawData, and treats every other block as a command reply: it stores that reply in
' CommandResult and signals CommandLock. Each remote-control query resets CommandLock, writes its
' command, then waits up to Timeout on that shared event, so only one query can be outstanding at
' a time.
Namespace TelviZa.Devices
    Public NotInheritable Class TelviZa_4075
        Inherits Device

        ''' <summary>
        ''' Milliseconds passed to CommandLock.WaitOne, so every remote query waits at most three
        ''' seconds for PreProcessData to deliver a reply.
        ''' </summary>
        Private Const Timeout As Integer = 3000

#Region " Remote Control Menu "

        ''' <summary>
        ''' Items declared WithEvents are wired to the Click or Popup handlers below.
        ''' MenuRCMeasVolt, MenuRCMeasMVolt, MenuRCMeasAmp, MenuRCMeasMCur, MenuRCMeasUCur and
        ''' MenuRCMeasTemp have no handlers and only group their DC/AC or sensor children.
        ''' </summary>
        Private WithEvents MenuRCDeviceSettings As New MenuItem
        Private WithEvents MenuRCLogging As New MenuItem
        Private WithEvents MenuRCMeasure As New MenuItem
        Private MenuRCMeasVolt As New MenuItem
        Private WithEvents MenuRCMeasVoltAC As New MenuItem
        Private WithEvents MenuRCMeasVoltDC As New MenuItem
        Private MenuRCMeasMVolt As New MenuItem
        Private WithEvents MenuRCMeasMVoltAC As New MenuItem
        Private WithEvents MenuRCMeasMVoltDC As New MenuItem
        Private MenuRCMeasAmp As New MenuItem
        Private WithEvents MenuRCMeasAmpAC As New MenuItem
        Private WithEvents MenuRCMeasAmpDC As New MenuItem
        Private WithEvents MenuRCMeasRes As New MenuItem
        Private WithEvents MenuRCMeasFreq As New MenuItem
        Private WithEvents MenuRCMeasCap As New MenuItem
        Private WithEvents MenuRCMeasDiode As New MenuItem
        Private WithEvents MenuRCMeasCont As New MenuItem
        Private MenuRCMeasMCur As New MenuItem
        Private WithEvents MenuRCMeasMCurDC As New MenuItem
        Private WithEvents MenuRCMeasMCurAC As New MenuItem
        Private MenuRCMeasUCur As New MenuItem
        Private WithEvents MenuRCMeasUCurDC As New MenuItem
        Private WithEvents MenuRCMeasUCurAC As New MenuItem
        Private MenuRCMeasTemp As New MenuItem
        Private WithEvents MenuRCMeasTempK As New MenuItem
        Private WithEvents MenuRCMeasTempJ As New MenuItem
        Private WithEvents MenuRCMeasTempR As New MenuItem
        Private WithEvents MenuRCMeasTempN As New MenuItem
        Private WithEvents MenuRCMeasTempB As New MenuItem
        Private WithEvents MenuRCMeasTempS As New MenuItem
        Private WithEvents MenuRCMeasTempT As New MenuItem
        Private WithEvents MenuRCMeasTempPT100 As New MenuItem
        Private WithEvents MenuRCMeasTempPT500 As New MenuItem
        Private WithEvents MenuRCMeasTempPT1000 As New MenuItem
        Private WithEvents MenuRCMeasTempCU50 As New MenuItem
        Private WithEvents MenuRCMeasTempNI120 As New MenuItem

        ''' <summary>
        ''' Adds the remote-control tree under Root: settings, logging and a measure submenu with
        ''' eleven entries, five of which open DC/AC pairs and one of which opens twelve temperature
        ''' sensors. Captions are assigned after the tree is built.
        ''' </summary>
        Public Overrides Sub CreateRemoteControlMenu(ByVal Root As System.Windows.Forms.MenuItem)
            ' Over a Network connection no remote-control items are added, so Root is left
            ' unchanged.
            If TypeOf App.Connection Is TelviZa.Connection.Network Then Return
            Root.MenuItems.AddRange(New MenuItem() {MenuRCDeviceSettings, MenuRCLogging, MenuRCMeasure})
            MenuRCMeasure.MenuItems.AddRange(New MenuItem() {MenuRCMeasVolt, MenuRCMeasMVolt, MenuRCMeasAmp, MenuRCMeasMCur, MenuRCMeasUCur, MenuRCMeasRes, _
                MenuRCMeasFreq, MenuRCMeasCap, MenuRCMeasDiode, MenuRCMeasCont, MenuRCMeasTemp})
            ' Each DC/AC pair lists DC first; the matching Click handlers each send a different
            ' ConfigType for DC and for AC.
            MenuRCMeasVolt.MenuItems.AddRange(New MenuItem() {MenuRCMeasVoltDC, MenuRCMeasVoltAC})
            MenuRCMeasMVolt.MenuItems.AddRange(New MenuItem() {MenuRCMeasMVoltDC, MenuRCMeasMVoltAC})
            MenuRCMeasAmp.MenuItems.AddRange(New MenuItem() {MenuRCMeasAmpDC, MenuRCMeasAmpAC})
            MenuRCMeasMCur.MenuItems.AddRange(New MenuItem() {MenuRCMeasMCurDC, MenuRCMeasMCurAC})
            MenuRCMeasUCur.MenuItems.AddRange(New MenuItem() {MenuRCMeasUCurDC, MenuRCMeasUCurAC})
            MenuRCMeasTemp.MenuItems.AddRange(New MenuItem() {MenuRCMeasTempK, MenuRCMeasTempJ, MenuRCMeasTempR, MenuRCMeasTempN, MenuRCMeasTempB, _
                MenuRCMeasTempS, MenuRCMeasTempT, MenuRCMeasTempPT100, MenuRCMeasTempPT500, MenuRCMeasTempPT1000, MenuRCMeasTempCU50, MenuRCMeasTempNI120})

            ' Captions come from App.L localization keys. Only the DC/AC children use fixed symbol
            ' text, so those captions do not depend on the language.
            MenuRCDeviceSettings.Text = App.L("MainForm.Menu.RCDeviceSettings")
            MenuRCLogging.Text = App.L("MainForm.Menu.RCLogging")
            MenuRCMeasure.Text = App.L("MainForm.Menu.RCMeas")
            MenuRCMeasVolt.Text = App.L("MainForm.Menu.RCMeasVolt")
            MenuRCMeasVoltDC.Text = "= DC"
            MenuRCMeasVoltAC.Text = "≈ AC"
            MenuRCMeasMVolt.Text = App.L("MainForm.Menu.RCMeasMVolt")
            MenuRCMeasMVoltDC.Text = "= DC"
            MenuRCMeasMVoltAC.Text = "≈ AC"
            MenuRCMeasAmp.Text = App.L("MainForm.Menu.RCMeasAmp")
            MenuRCMeasAmpDC.Text = "= DC"
            MenuRCMeasAmpAC.Text = "≈ AC"
            MenuRCMeasMCur.Text = App.L("MainForm.Menu.RCMeasMAmp")
            MenuRCMeasMCurDC.Text = "= DC"
            MenuRCMeasMCurAC.Text = "≈ AC"
            MenuRCMeasUCur.Text = App.L("MainForm.Menu.RCMeasUAmp")
            MenuRCMeasUCurDC.Text = "= DC"
            MenuRCMeasUCurAC.Text = "≈ AC"
            MenuRCMeasRes.Text = App.L("MainForm.Menu.RCMeasResistance")
            MenuRCMeasFreq.Text = App.L("MainForm.Menu.RCMeasFrequency")
            MenuRCMeasCap.Text = App.L("MainForm.Menu.RCMeasCapacity")
            MenuRCMeasDiode.Text = App.L("MainForm.Menu.RCMeasDiode")
            MenuRCMeasCont.Text = App.L("MainForm.Menu.RCMeasContinuity")
            MenuRCMeasTemp.Text = App.L("MainForm.Menu.RCMeasTemp")
            MenuRCMeasTempK.Text = App.L("MainForm.Menu.RCMeasTempK")
            MenuRCMeasTempJ.Text = App.L("MainForm.Menu.RCMeasTempJ")
            MenuRCMeasTempR.Text = App.L("MainForm.Menu.RCMeasTempR")
            MenuRCMeasTempN.Text = App.L("MainForm.Menu.RCMeasTempN")
            MenuRCMeasTempB.Text = App.L("MainForm.Menu.RCMeasTempB")
            MenuRCMeasTempS.Text = App.L("MainForm.Menu.RCMeasTempS")
            MenuRCMeasTempT.Text = App.L("MainForm.Menu.RCMeasTempT")
            MenuRCMeasTempPT100.Text = App.L("MainForm.Menu.RCMeasTempPT100")
            MenuRCMeasTempPT500.Text = App.L("MainForm.Menu.RCMeasTempPT500")
            MenuRCMeasTempPT1000.Text = App.L("MainForm.Menu.RCMeasTempPT1000")
            MenuRCMeasTempCU50.Text = App.L("MainForm.Menu.RCMeasTempCU50")
            MenuRCMeasTempNI120.Text = App.L("MainForm.Menu.RCMeasTempNI120")
        End Sub

        ''' <summary>
        ''' The dialog is shown modally, and the Using block disposes it once ShowDialog returns.
        ''' </summary>
        Private Sub MenuRCDeviceSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCDeviceSettings.Click
            ' The check skips the dialog unless the active device is a TelviZa_4075.
            If Not TypeOf App.Device Is TelviZa_4075 Then Return

            Using Dlg As New UI.P4075SettingsDialog
                Dlg.ShowDialog()
            End Using
        End Sub

        ''' <summary>
        ''' Opens the logging dialog only when the active device is this model, the same guard used
        ''' by the settings item.
        ''' </summary>
        Private Sub MenuRCLogging_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCLogging.Click
            If Not TypeOf App.Device Is TelviZa_4075 Then Return

            Using Dlg As New UI.P4075LoggingDialog
                Dlg.ShowDialog()
            End Using
        End Sub

        ''' <summary>
        ''' Refreshes the check marks each time the measure submenu opens, so they reflect the
        ''' device's current function rather than the last click.
        ''' </summary>
        Private Sub MenuRCMeasure_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles MenuRCMeasure.Popup
            If Not TypeOf App.Device Is TelviZa_4075 Then Return

            ' Reading Config sends CONFIG? to the device and blocks up to Timeout. A timeout
            ' yields ConfigType.Unknown, which matches no item, so every check mark set below is
            ' cleared.
            Dim CurrentConfig As ConfigType = DirectCast(App.Device, TelviZa_4075).Config

            ' Each line compares against a different ConfigType, so at most one of these items
            ' ends up checked.
            MenuRCMeasVoltDC.Checked = CurrentConfig = ConfigType.VoltDC
            MenuRCMeasVoltAC.Checked = CurrentConfig = ConfigType.VoltAC
            MenuRCMeasAmpDC.Checked = CurrentConfig = ConfigType.CurrentDC
            MenuRCMeasAmpAC.Checked = CurrentConfig = ConfigType.CurrentAC
            MenuRCMeasMCurDC.Checked = CurrentConfig = ConfigType.MCurrentDC
            MenuRCMeasMCurAC.Checked = CurrentConfig = ConfigType.MCurrentAC
            MenuRCMeasUCurDC.Checked = CurrentConfig = ConfigType.uCurrentDC
            MenuRCMeasUCurAC.Checked = CurrentConfig = ConfigType.uCurrentAC
            MenuRCMeasRes.Checked = CurrentConfig = ConfigType.Resistance
            MenuRCMeasFreq.Checked = CurrentConfig = ConfigType.Frequency
            MenuRCMeasCap.Checked = CurrentConfig = ConfigType.Capacitance
            MenuRCMeasDiode.Checked = CurrentConfig = ConfigType.Diode
            MenuRCMeasCont.Checked = CurrentConfig = ConfigType.Continuity
            MenuRCMeasTempK.Checked = CurrentConfig = ConfigType.TCK
            MenuRCMeasTempJ.Checked = CurrentConfig = ConfigType.TCJ
            MenuRCMeasTempR.Checked = CurrentConfig = ConfigType.TCR
            MenuRCMeasTempN.Checked = CurrentConfig = ConfigType.TCN
            MenuRCMeasTempB.Checked = CurrentConfig = ConfigType.TCB
            MenuRCMeasTempS.Checked = CurrentConfig = ConfigType.TCS
            MenuRCMeasTempT.Checked = CurrentConfig = ConfigType.TCT
            MenuRCMeasTempPT100.Checked = CurrentConfig = ConfigType.PT100
            MenuRCMeasTempPT500.Checked = CurrentConfig = ConfigType.PT500
            MenuRCMeasTempPT1000.Checked = CurrentConfig = ConfigType.PT1000
            MenuRCMeasTempCU50.Checked = CurrentConfig = ConfigType.CU50
            MenuRCMeasTempNI120.Checked = CurrentConfig = ConfigType.NI120
        End Sub

        ''' <summary>
        ''' Each Click handler assigns Config on this instance; the setter writes a CONF: command
        ''' and returns without waiting for any reply.
        ''' </summary>
        Private Sub MenuRCMeasVoltDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasVoltDC.Click
            Config = ConfigType.VoltDC
        End Sub
        Private Sub MenuRCMeasVoltAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasVoltAC.Click
            Config = ConfigType.VoltAC
        End Sub
        Private Sub MenuRCMeasMVoltDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMVoltDC.Click
            Config = ConfigType.MVoltDC
        End Sub
        Private Sub MenuRCMeasMVoltAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMVoltAC.Click
            Config = ConfigType.MVoltAC
        End Sub
        Private Sub MenuRCMeasAmpDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasAmpDC.Click
            Config = ConfigType.CurrentDC
        End Sub
        Private Sub MenuRCMeasAmpAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasAmpAC.Click
            Config = ConfigType.CurrentAC
        End Sub
        Private Sub MenuRCMeasRes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasRes.Click
            Config = ConfigType.Resistance
        End Sub
        Private Sub MenuRCMeasFreq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasFreq.Click
            Config = ConfigType.Frequency
        End Sub
        Private Sub MenuRCMeasCap_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasCap.Click
            Config = ConfigType.Capacitance
        End Sub
        Private Sub MenuRCMeasDiode_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasDiode.Click
            Config = ConfigType.Diode
        End Sub
        Private Sub MenuRCMeasCont_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasCont.Click
            Config = ConfigType.Continuity
        End Sub
        Private Sub MenuRCMeasMCurDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMCurDC.Click
            Config = ConfigType.MCurrentDC
        End Sub
        Private Sub MenuRCMeasMCurAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasMCurAC.Click
            Config = ConfigType.MCurrentAC
        End Sub
        Private Sub MenuRCMeasUCurDC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasUCurDC.Click
            Config = ConfigType.uCurrentDC
        End Sub
        Private Sub MenuRCMeasUCurAC_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasUCurAC.Click
            Config = ConfigType.uCurrentAC
        End Sub
        Private Sub MenuRCMeasTempK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempK.Click
            Config = ConfigType.TCK
        End Sub
        Private Sub MenuRCMeasTempJ_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempJ.Click
            Config = ConfigType.TCJ
        End Sub
        Private Sub MenuRCMeasTempR_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempR.Click
            Config = ConfigType.TCR
        End Sub
        Private Sub MenuRCMeasTempN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempN.Click
            Config = ConfigType.TCN
        End Sub
        Private Sub MenuRCMeasTempB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempB.Click
            Config = ConfigType.TCB
        End Sub
        Private Sub MenuRCMeasTempS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempS.Click
            Config = ConfigType.TCS
        End Sub
        Private Sub MenuRCMeasTempT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempT.Click
            Config = ConfigType.TCT
        End Sub
        Private Sub MenuRCMeasTempPT100_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT100.Click
            Config = ConfigType.PT100
        End Sub
        Private Sub MenuRCMeasTempPT500_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT500.Click
            Config = ConfigType.PT500
        End Sub
        Private Sub MenuRCMeasTempPT1000_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempPT1000.Click
            Config = ConfigType.PT1000
        End Sub
        Private Sub MenuRCMeasTempCU50_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempCU50.Click
            Config = ConfigType.CU50
        End Sub
        Private Sub MenuRCMeasTempNI120_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MenuRCMeasTempNI120.Click
            Config = ConfigType.NI120
        End Sub

#End Region

#Region " Device Specs "

        ''' <summary>
        ''' Overload limits. ApplyData and LoadDeviceFile compare readings against them and replace
        ''' out-of-range values with positive or negative infinity.
        ''' </summary>
        Private Const MaxV As Double = 1000 ' = 1000 V
        ''' <summary>
        ''' Used in ApplyData only in the two-line mV case, and only by exact equality against plus
        ''' or minus this value.
        ''' </summary>
        Private Const MaxmV As Double = 0.62 ' = 0.62 V
        Private Const MaxRes As Double = 62000000 ' = 62.000 e+6 Ohm
        ''' <summary>
        ''' Compared by exact equality in both ApplyData and LoadDeviceFile; a reading equal to it
        ''' becomes positive infinity.
        ''' </summary>
        Private Const MaxCont As Double = 631.38 ' = 631.38 Ohm
        ''' <summary>
        ''' Temperature bounds in ApplyData are inclusive: a °C reading of 1370 or more becomes
        ''' positive infinity and −200 or less becomes negative infinity.
        ''' </summary>
        Private Const MaxTempC As Double = 1370 ' = 1370 Celsius
        Private Const MinTempC As Double = -200 ' = −200 Celsius
        Private Const MaxTempF As Double = 2498 ' = 2498 Fahrenheit
        Private Const MinTempF As Double = -328 ' = −328 Fahrenheit
        Private Const MaxµA As Double = 0.0062 ' = 0.0062 A
        Private Const MaxmA As Double = 0.62 ' = 0.62 A
        Private Const MaxA As Double = 10 ' = 10 A

#End Region

#Region " Constructor / Configfuntion "

        ''' <summary>
        ''' Records which request is pending. Every request method sets it before writing and puts
        ''' it back to Read after the wait, whether the wait succeeded or timed out.
        ''' </summary>
        Private CurrentCommand As CommandType = CommandType.Read
        ''' <summary>
        ''' A manual-reset event that starts unsignaled. Requests call Reset before writing, because
        ''' a signal left over from an earlier reply would otherwise let WaitOne return at once with
        ''' the old CommandResult.
        ''' </summary>
        Private CommandLock As New Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Written by PreProcessData on the receiving side before it sets CommandLock, then read by
        ''' the waiting request method.
        ''' </summary>
        Private CommandResult As String
        ''' <summary>
        ''' Holds decoded text across received chunks until a CR LF pair closes a block; any text
        ''' after the last CR LF stays here for the next call.
        ''' </summary>
        Private Buffer As New Text.StringBuilder
        Public CurrentConfig As ConfigType
        Public CurrentIsAC, CurrentIsDegC As Boolean
        ''' <summary>
        ''' ISO-8859-1 maps each byte 0–255 to the character with the same code and back again, so
        ''' the Chr(255) checks and the byte-to-text round trips keep every byte.
        ''' </summary>
        Private Shared ReadOnly Enc As Text.Encoding = Text.Encoding.GetEncoding("iso-8859-1")

        ''' <summary>
        ''' Hands the raw data to the base Device constructor unchanged.
        ''' </summary>
        Public Sub New(ByVal Data() As Byte)
            MyBase.New(Data)
        End Sub

        ''' <summary>
        ''' Fills in the static description for this model. Connection combines the Serial and
        ''' UdpNetwork flags with Or, so both transports are offered. ComSettings uses the usual
        ''' baud, data bits, parity, stop bits notation.
        ''' </summary>
        Public Overrides Sub ApplyInfo()
            Me.Model = "TelviZa 4075"
            Me.Chipset = "(not set)"
            Me.Type = DeviceType.TableDMM
            Me.Connection = ConnectionType.Serial Or ConnectionType.UdpNetwork
            Me.PacketSize = 0
            Me.ComSettings = "9600,8,N,1"
            Me.LanSettings = "UDP://192.168.1.25:1200"
            ' The installer path is relative, built from a Driver folder and a model subfolder
            ' with Path.Combine so the platform separator is used.
            Me.Driver = IO.Path.Combine(IO.Path.Combine("Driver", "TelviZa_4075"), "PL2303_Prolific_DriverInstaller_v1160.exe")
        End Sub

        ''' <summary>
        ''' Starts continuous output by calling Read(Integer.MaxValue), which writes READ:GOON
        ''' directly. It returns Nothing instead of an init packet.
        ''' </summary>
        Public Overrides Function CreateInitData() As Byte()
            Read(Integer.MaxValue)
            Return Nothing
        End Function

        ''' <summary>
        ''' Decodes RawData with Latin-1 and picks a parser by Like patterns, tested in order.
        ''' Voltage is tested before diode: a diode line ends in " V", which fails "* V *" because
        ''' that pattern needs a space after the V. Text matching no pattern throws
        ''' UnknownDataException.
        ''' </summary>
        Public Overrides Sub ApplyData()
            Dim RawString As String = Enc.GetString(Me.RawData)
            ' Splitting on a single space keeps empty entries, so every extra space adds an empty
            ' element and shifts the later indices.
            Dim Parts As String() = RawString.Split(" "c)

#Region " Voltage "

            ' Example for V DC: "   1.345 V DC 00"
            ' Example for mV DC: " 123.763 mV DC 00\r\n-122.752 mV DC 00"
            ' Example for V AC: "   2.572 V AC 00"
            ' Example for mV AC: "   2.752 mV AC 00\r\n  -3.452 mV AC 00"
            If RawString Like "* V *" OrElse RawString Like "* mV *" Then
                ' Splitting on both CR and LF with RemoveEmptyEntries drops the empty piece
                ' between them. One line means a single reading; two lines mean a primary reading
                ' plus a frequency line.
                Dim Lines As String() = RawString.Split(ControlChars.CrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If Lines.Length = 1 Then

                    ' Only a single measure value
                    Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                    Primary.Unit = Parts(1) ' should always be V
                    ' Overload is checked before ProcessRange. For example, −1000 becomes negative
                    ' infinity, and ProcessRange then sees Math.Abs as infinity, leaving Range
                    ' empty and Value at negative infinity.
                    If Primary.UnitValue >= MaxV Then Primary.UnitValue = Double.PositiveInfinity
                    If Primary.UnitValue <= -MaxV Then Primary.UnitValue = Double.NegativeInfinity
                    ' Derives Primary.Value and Range from UnitValue. For example, 2.572 is above
                    ' 1, so Range stays empty and Value is 2.572.
                    ProcessRange()
                    ' The token after the unit sets the AC or DC flag; any other token throws with
                    ' the raw bytes attached.
                    Select Case Parts(2)
                        Case "AC" : AC = True
                        Case "DC" : DC = True
                        Case Else : Throw New UnknownDataException("Unknown voltage unit: " & Parts(2), RawData)
                    End Select
                Else

                    ' Primary and secondary measure value
                    Dim PrimaryParts As String() = Lines(0).Split(" "c)
                    Dim SecondaryParts As String() = Lines(1).Split(" "c)
                    ' In the two-line form the value is read from index 1 of the first line, which
                    ' skips whatever comes before that line's first space.
                    Primary.UnitValue = Convert.ToDouble(PrimaryParts(1), App.ICul)
                    Primary.Unit = PrimaryParts(2)
                    ' mV readings are relabeled as V. Their overload test is an exact match
                    ' against plus or minus MaxmV rather than the MaxV thresholds used for V.
                    If Primary.Unit = "mV" Then
                        Primary.Unit = "V"
                        If Primary.UnitValue = MaxmV Then Primary.UnitValue = Double.PositiveInfinity
                        If Primary.UnitValue = -MaxmV Then Primary.UnitValue = Double.NegativeInfinity
                    Else
                        If Primary.UnitValue >= MaxV Then Primary.UnitValue = Double.PositiveInfinity
                        If Primary.UnitValue <= -MaxV Then Primary.UnitValue = Double.NegativeInfinity
                    End If
                    ProcessRange()
                    Select Case PrimaryParts(3)
                        Case "AC" : AC = True
                        Case "DC" : DC = True
                        Case Else : Throw New UnknownDataException("Unknown voltage unit: " & Parts(2), RawData)
                    End Select

                    ' The secondary measurement is allways Frequency
                    Secondary.Value = Convert.ToDouble(SecondaryParts(1), App.ICul)
                    Secondary.Unit = SecondaryParts(2) ' should always be Hz
                    Secondary.IsSet = True
                End If
#End Region
#Region " Ampere "

                ' Example for A DC: "   1.345 A DC 00"
                ' Example for mA DC: "   1.245 A DC 00\r\n  0.000 mA DC 00"
                ' Example for uA DC: "   1.245 A DC 00\r\n  0.000 uA DC 00"
                ' Example for A AC: "   1.345 A DC 00"
                ' Example for mA AC: "   1.245 A DC 00\r\n  0.000 mA AC 00"
                ' Example for uA AC: "   1.245 A DC 00\r\n  0.000 uA AC 00"
            ElseIf RawString Like "* A *" Then
                ' Reached only when neither voltage pattern matched. Current readings get no
                ' overload limit here; the unit token is copied as received and only ProcessRange
                ' scales the value.
                Dim Lines As String() = RawString.Split(ControlChars.CrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If Lines.Length = 1 Then

                    ' Only a single measure value
                    Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                    Primary.Unit = Parts(1) ' A, mA, uA
                    ProcessRange()
                    Select Case Parts(2)
                        Case "AC" : AC = True
                        Case "DC" : DC = True
                        Case Else : Throw New UnknownDataException("Unknown ampere unit: " & Parts(2), RawData)
                    End Select
                Else
                    ' Primary and secondary measure value
                    Dim PrimaryParts As String() = Lines(0).Split(" "c)
                    Dim SecondaryParts As String() = Lines(1).Split(" "c)
                    ' As with voltage, the two-line form reads the value from index 1 and the unit
                    ' from index 2 of the first line.
                    Primary.UnitValue = Convert.ToDouble(PrimaryParts(1), App.ICul)
                    Primary.Unit = PrimaryParts(2) ' should always be A
                    ProcessRange()
                    Select Case PrimaryParts(3)
                        Case "AC" : AC = True
                        Case "DC" : DC = True
                        Case Else : Throw New UnknownDataException("Unknown ampere unit: " & Parts(2), RawData)
                    End Select

                    ' The secondary measurement is allways Frequency
                    Secondary.Value = Convert.ToDouble(SecondaryParts(1), App.ICul)
                    Secondary.Unit = SecondaryParts(2) ' should always be Hz
                    Secondary.IsSet = True
                End If
#End Region
#Region " Resistance / Continuity "

            ElseIf RawString Like "* OHM" Then
                ' Example for Resistance: "  9.200 OHM 00"
                ' Example for Continuity: "  20.50 OHM 00"
                Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul) ' Only a single measure value
                ' The OHM token is replaced by the Ω sign. Values at or above MaxRes, or exactly
                ' equal to MaxCont, become positive infinity. For example, 9.2 then passes through
                ' ProcessRange with an empty Range.
                Primary.Unit = "Ω"
                If Primary.UnitValue >= MaxRes Then Primary.UnitValue = Double.PositiveInfinity
                If Primary.UnitValue = MaxCont Then Primary.UnitValue = Double.PositiveInfinity
                ProcessRange()
#End Region
#Region " Temperature "

            ElseIf RawString Like "* TC?" OrElse RawString Like "* PT*" OrElse RawString Like "* CU50" OrElse RawString Like "* NI120" Then
                ' Example for Temperature: Temperature: "  20.50 CEL 00" / "  20.50 FER 00" / "  20.50 KEL 00"
                Primary.Value = Convert.ToDouble(Parts(0), App.ICul)
                ' Temperature sets Primary.Value directly and does not call ProcessRange. CEL maps
                ' to °C and FER to °F, each with its own overload bounds; any other unit token
                ' throws.
                Select Case Parts(1)
                    Case "CEL"
                        Primary.Unit = "°C"
                        If Primary.Value >= MaxTempC Then Primary.Value = Double.PositiveInfinity
                        If Primary.Value <= MinTempC Then Primary.Value = Double.NegativeInfinity
                    Case "FER"
                        Primary.Unit = "°F"
                        If Primary.Value >= MaxTempF Then Primary.Value = Double.PositiveInfinity
                        If Primary.Value <= MinTempF Then Primary.Value = Double.NegativeInfinity
                    Case Else
                        Throw New UnknownDataException("Unknown temperature unit: " & Parts(1), RawData)
                End Select
                ' UnitValue mirrors Value, because temperatures are not scaled by a prefix.
                Primary.UnitValue = Primary.Value
#End Region
#Region " Frequency / Capacity / Diode "

                ' Example for Frequency: "   12 Hz FREQ      0.0 %"
            ElseIf RawString Like "* Hz FREQ*" Then
                ' Frequency uses the same one-line or two-line split as voltage, but applies no
                ' overload limit.
                Dim Lines As String() = RawString.Split(ControlChars.CrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
                If Lines.Length = 1 Then

                    ' Only a single measure value
                    Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul)
                    Primary.Unit = Parts(1) ' Hz, kHz, MHz
                    ProcessRange() ' For some reasons, the device ignores the range
                Else

                    ' Primary and secondary measure value
                    Dim PrimaryParts As String() = Lines(0).Split(" "c)
                    Dim SecondaryParts As String() = Lines(1).Split(" "c)
                    ' The duty-cycle text in the second line carries a trailing character that is
                    ' cut off before parsing, so "50.0%" parses as 50.0.
                    Primary.UnitValue = Convert.ToDouble(PrimaryParts(1), App.ICul)
                    Primary.Unit = PrimaryParts(2) ' Hz, kHz, MHz
                    ProcessRange() ' For some reasons, the device ignores the range

                    ' The secondary measurement is the duty cycle
                    Secondary.Value = Convert.ToDouble(SecondaryParts(1).Substring(0, SecondaryParts(1).Length - 1), App.ICul)
                    Secondary.Unit = "%"
                    Secondary.IsSet = True
                End If
                ' Example for Capacity: " 0.0124 uF C    CAP"
            ElseIf RawString Like "* pF CAP" Then
                ' Divides by 10^12 to turn picofarads into farads. For example, 1240 gives
                ' 1.24e-9, which is not above 0.000001, so ProcessRange picks "n" and Value 1.24.
                ' Substring(1, 1) of "pF" leaves "F" as the unit.
                Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul) / 1000000000000 ' Only a single measure value
                Primary.Unit = Parts(1).Substring(1, 1)
                ProcessRange()
                ' Example for Diode: " 0.5671 V "
            ElseIf RawString Like "* V" Then
                ' Diode readings above 2.79 become positive infinity. ProcessRange is not called,
                ' so Value is copied from UnitValue as is.
                Primary.UnitValue = Convert.ToDouble(Parts(0), App.ICul) ' Only a single measure value
                Primary.Unit = Parts(1) ' Should always be V
                If Primary.UnitValue > 2.79 Then Primary.UnitValue = Double.PositiveInfinity
                Primary.Value = Primary.UnitValue
            Else
                ' Any text matching none of the patterns is rejected together with its raw bytes.
                Throw New UnknownDataException("Received unknown data.", RawData)
            End If
#End Region

        End Sub

        Public Overrides Function PreProcessData(ByVal Data() As Byte) As Byte()
            ' When exactly four characters remain in Buffer and all are Chr(255), the new chunk is
            ' dropped and a "Voltage mV" line is appended instead. That line later arrives as a
            ' command reply, which the Config getter maps to ConfigType.Unknown.
            If Me.Buffer.Length = 4 Then
                If Buffer(0) = Chr(255) AndAlso Buffer(1) = Chr(255) AndAlso Buffer(2) = Chr(255) AndAlso Buffer(3) = Chr(255) Then
                    ' The received data was only a bugfix mark
                    Buffer.AppendLine("Voltage mV")
                Else
                    ' FixData removes 0 and 255 bytes before the chunk is decoded and appended.
                    Buffer.Append(Enc.GetString(FixData(Data)))
                End If
            Else
                Buffer.Append(Enc.GetString(FixData(Data)))
            End If

            ' Get the next complete data block
            Dim CompleteBlock As String
            ' Takes everything up to the last CR LF as one block and removes it, plus the two CR
            ' LF characters, from Buffer. For example, "+1.2 V DC 00\r\n+1.3" yields "+1.2 V DC
            ' 00" and leaves "+1.3". Two complete lines come out as one block with a CR LF inside,
            ' which is how two-line readings reach ApplyData. Empty blocks are skipped, and if no
            ' CR LF is present the method returns Nothing.
            Do
                Dim Buffered As String = Buffer.ToString
                Dim i As Integer = Buffered.LastIndexOf(ControlChars.CrLf)
                If i = -1 Then Return Nothing
                CompleteBlock = Buffered.Substring(0, i)
                Buffer.Remove(0, i + 2)
                If String.IsNullOrEmpty(CompleteBlock) Then Continue Do
                Exit Do
            Loop

            ' 4070B MIN/MAX readings
            '   Max reading: M<CR><LF>+1234.5<CR><LF>
            '   Min reading: S<CR><LF>+1234.4<CR><LF>
            If CompleteBlock.StartsWith("M ") Then
                ' An M block is pushed back into Buffer with a line end so it joins the next S
                ' block. Once the block already contains a line starting with "S ", Buffer is
                ' emptied and the combined block goes on as data. A lone S block returns Nothing.
                Buffer.AppendLine(CompleteBlock)
                If Not CompleteBlock.Contains(ControlChars.CrLf & "S ") Then Exit Function
                Buffer.Remove(0, Buffer.Length) ' Get both values in one buffer
            ElseIf CompleteBlock.StartsWith("S ") Then
                Exit Function
            End If

            ' Check for a valid data package
            If CompleteBlock.StartsWith("+") OrElse CompleteBlock.StartsWith("-") OrElse CompleteBlock.StartsWith("M ") Then
                ' Data block processing
                Return Enc.GetBytes(CompleteBlock)
            Else
                ' Command response
                Me.CommandResult = CompleteBlock
                ' CommandResult is written before Set so the woken request reads the new reply.
                ' Every block not starting with "+", "-" or "M " is treated as a reply, even when
                ' no request is pending.
                Me.CommandLock.Set()
                Exit Function
            End If
        End Function

        ''' <summary>
        ''' Over Network this returns True without querying the device. Over serial it runs the ID
        ''' query; on timeout ID returns a default IdInfo whose Model is Nothing, so the comparison
        ''' is False.
        ''' </summary>
        Public Overrides Function ValidateDevice() As Boolean
            If TypeOf App.Connection Is TelviZa.Connection.Network Then Return True
            Return (ID.Model = "TELVIZA 4075")
        End Function

        ''' <summary>
        ''' Reads a device log file in two phases. Header lines set the function, interval and start
        ''' time until a line starting with "Index" switches to data mode. Each data line becomes
        ''' one DataStore entry stamped StartTime plus (Index − 1) × Interval seconds; for example,
        ''' index 3 at interval 5 lands 10 seconds after the start.
        ''' </summary>
        Friend Shared Sub LoadDeviceFile(ByVal Filename As String, ByVal Store As Core.DataStore)
            ' FileShare.Read lets other readers open the file while it is parsed; the stream uses
            ' an 8192-byte buffer.
            Using BReader As New IO.FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 8192)
                Using FReader As New IO.StreamReader(BReader)
                    Dim CurrentFunction As String = ""
                    Dim CurrentInterval As Integer
                    Dim StartTime As DateTime
                    Dim IsDataReadin As Boolean
                    Do Until FReader.EndOfStream
                        Dim Line As String = FReader.ReadLine
                        ' Blank lines and lines starting with a NUL character are skipped. The
                        ' Trim check runs first, so Chars(0) is never read on an empty line.
                        If String.IsNullOrEmpty(Line.Trim) Then Continue Do
                        If Line.Chars(0) = ControlChars.NullChar Then Continue Do

                        If Not IsDataReadin Then

                            ' Parse file header data
                            If Line.StartsWith("SN:") AndAlso Not Line.Substring(4).StartsWith("4075") Then Throw New InvalidOperationException("Invalid device log file")
                            ' A SN line whose text from index 4 does not start with 4075 aborts
                            ' the load. Main Function text from index 15 selects the parser branch
                            ' used for all data lines.
                            If Line.StartsWith("Main Function:") Then CurrentFunction = Line.Substring(15) ' Extract the function
                            ' Five characters from index 10 hold the interval in seconds; CInt
                            ' throws if they are not numeric.
                            If Line.StartsWith("Interval:") Then CurrentInterval = CInt(Line.Substring(10, 5)) ' Get the device interval
                            ' Time holds a date and a time separated by a space, each split on "-"
                            ' into year, month, day and hour, minute, second.
                            If Line.StartsWith("Time:") Then ' Extract the start time
                                Dim TimeParts As String() = Line.Substring(5).Trim.Split(" "c)
                                Dim DateParts As String() = TimeParts(0).Split("-"c)
                                Dim HourParts As String() = TimeParts(1).Split("-"c)
                                StartTime = New Date(CInt(DateParts(0)), CInt(DateParts(1)), CInt(DateParts(2)), CInt(HourParts(0)), CInt(HourParts(1)), CInt(HourParts(2)))
                            End If
                            ' After the Index header every later line is parsed as data, so header
                            ' keys appearing after it are no longer recognised.
                            If Line.StartsWith("Index", StringComparison.InvariantCulture) Then IsDataReadin = True

                        Else

                            ' Parse file content
                            Dim Index As Integer = CInt(Line.Substring(0, 10))

                            ' Parse the value string and split it. 0123.45678<loc> U<Ueinheit>
                            If Not (Line.Length > 11) Then Continue Do

                            ' Parse the main value data field
                            Dim Mdvf As String = Line.Substring(11)
                            ' Data lines carry the index in their first ten characters, and the
                            ' index is parsed before the length check. The value field starts at
                            ' index 11 and ends at the first tab, if one is present.
                            If Mdvf.Contains(ControlChars.Tab) Then Mdvf = Mdvf.Substring(0, Mdvf.IndexOf(ControlChars.Tab))

                            ' Temperature functions strip the last three characters to get the
                            ' value. The first of those three characters becomes the unit letter
                            ' after a degree sign.
                            If CurrentFunction.StartsWith("Thermoc", StringComparison.InvariantCultureIgnoreCase) OrElse CurrentFunction.StartsWith("CU50", StringComparison.InvariantCultureIgnoreCase) _
                                    OrElse CurrentFunction.StartsWith("NI120", StringComparison.InvariantCultureIgnoreCase) OrElse CurrentFunction.StartsWith("PT100-392", StringComparison.InvariantCultureIgnoreCase) _
                                    OrElse CurrentFunction.StartsWith("PT500-392", StringComparison.InvariantCultureIgnoreCase) OrElse CurrentFunction.StartsWith("PT1000-392", StringComparison.InvariantCultureIgnoreCase) Then ' Temperature
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 3), App.ICul)
                                Dim TempUnit As String = String.Concat("°", Mdvf.Substring(Mdvf.Length - 3, 1))
                                ' Add the entry
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = dVal, .Range = "", .Unit = TempUnit, .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("Volt", StringComparison.InvariantCultureIgnoreCase) Then ' Tension
                                ' A function name ending in MV switches to millivolt handling,
                                ' with overload above 600 instead of 1000. Value is the raw
                                ' reading times 1000 with Range "m", so 0.0125 is stored as Value
                                ' 12.5 while UnitValue keeps 0.0125.
                                Dim UnitMilli As Boolean = CurrentFunction.EndsWith("MV", StringComparison.InvariantCultureIgnoreCase)
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 1), App.ICul) ' Get the raw value
                                If UnitMilli Then ' Scalevalueprocessing
                                    If dVal > 600 Then dVal = Double.PositiveInfinity
                                Else
                                    If dVal > 1000 Then dVal = Double.PositiveInfinity
                                End If
                                ' Add the entry
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = If(UnitMilli, (dVal * 1000), dVal), _
                                    .Range = If(UnitMilli, "m", ""), .Unit = "V", .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("OHM", StringComparison.InvariantCultureIgnoreCase) Then ' Resistance
                                ' The exact value 63045000 becomes positive infinity. Finite
                                ' values above 10^6 get "M" and above 10^3 get "k", so 4700 is
                                ' stored as 4.7 k. Infinity keeps an empty prefix.
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 3), App.ICul) ' Get the raw value
                                If dVal = 63045000 Then dVal = Double.PositiveInfinity
                                ' Add the entry
                                Dim Prefix As String = ""
                                Dim PrefixedValue As Double = dVal
                                If PrefixedValue = Double.PositiveInfinity Then
                                ElseIf PrefixedValue > 1000000 Then
                                    PrefixedValue /= 1000000 : Prefix = "M"
                                ElseIf PrefixedValue > 1000 Then
                                    PrefixedValue /= 1000 : Prefix = "k"
                                End If
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = PrefixedValue, .Range = Prefix, .Unit = "Ω", .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("Cont", StringComparison.InvariantCultureIgnoreCase) Then ' Continuity
                                ' Continuity keeps the raw value without a prefix; only an exact
                                ' MaxCont reading becomes infinity.
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 3), App.ICul) ' Get the raw value
                                If dVal = MaxCont Then dVal = Double.PositiveInfinity
                                ' Add the entry
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = dVal, .Range = "", .Unit = "Ω", .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("Diode", StringComparison.InvariantCultureIgnoreCase) Then ' Diode
                                ' One trailing unit character is dropped, and the exact value
                                ' 2.7969 becomes positive infinity.
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 1), App.ICul) ' Get the raw value
                                If dVal = 2.7969 Then dVal = Double.PositiveInfinity
                                ' Add the entry
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = dVal, .Range = "", .Unit = "V", .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("Freq", StringComparison.InvariantCultureIgnoreCase) Then ' Frequency
                                ' Two trailing characters are dropped, and values above 60,000,000
                                ' become infinity. The same prefix rule as resistance turns 12500
                                ' into 12.5 k.
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 2), App.ICul) ' Get the raw value
                                Dim PrefixedValue As Double, Prefix As String = ""
                                If dVal > 60000000 Then dVal = Double.PositiveInfinity
                                PrefixedValue = dVal
                                If PrefixedValue = Double.PositiveInfinity Then
                                ElseIf PrefixedValue > 1000000 Then
                                    PrefixedValue /= 1000000 : Prefix = "M"
                                ElseIf PrefixedValue > 1000 Then
                                    PrefixedValue /= 1000 : Prefix = "k"
                                End If
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = PrefixedValue, .Range = Prefix, .Unit = "Hz", .UnitValue = dVal})

                            ElseIf CurrentFunction.StartsWith("Current", StringComparison.InvariantCultureIgnoreCase) Then ' Current
                                ' Case order matters: the first match wins. 0.00025 becomes 250
                                ' with "µ", 0.25 becomes 250 with "m", and 2 stays 2 without a
                                ' prefix.
                                Dim dVal As Double = Double.Parse(Mdvf.Substring(0, Mdvf.Length - 1), App.ICul) ' Get the raw value
                                Dim PrefixedValue As Double, Prefix As String = "" ' Currentprocessing
                                PrefixedValue = dVal
                                Select Case Math.Abs(dVal)
                                    Case Is = Double.PositiveInfinity ' Unchanged
                                    Case Is < 0.001 : PrefixedValue *= 1000000 : Prefix = "µ"
                                    Case Is < 1 : PrefixedValue *= 1000 : Prefix = "m"
                                End Select
                                Store.AddEntry(New Core.DataStore.DataEntry With {.DateTime = StartTime.AddSeconds((Index - 1) * CurrentInterval), .Value = PrefixedValue, .Range = Prefix, .Unit = "A", .UnitValue = dVal})

                            Else
                                ' A Main Function that matches none of the branches aborts the
                                ' load, carrying the offending line's bytes.
                                Throw New UnknownDataException("Unknown data detected in file!", Enc.GetBytes(Line))
                            End If
                        End If
                    Loop
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Picks Primary.Range and scales Value from UnitValue using strict greater-than thresholds
        ''' on the absolute value. Exactly 1000 stays unprefixed, while exactly 1 becomes 1000 with
        ''' "m". Zero and infinity keep an empty Range, and NaN fails every comparison and falls to
        ''' "n".
        ''' </summary>
        Private Sub ProcessRange()
            Select Case Math.Abs(Me.Primary.UnitValue)
                Case Is = 0, Double.PositiveInfinity ' special values
                    Me.Primary.Range = ""
                    Me.Primary.Value = Me.Primary.UnitValue

                Case Is > 1000000 ' mega
                    Me.Primary.Range = "M"
                    Me.Primary.Value = Me.Primary.UnitValue / 1000000

                Case Is > 1000 ' kilo
                    Me.Primary.Range = "k"
                    Me.Primary.Value = Me.Primary.UnitValue / 1000
                Case Is > 1 ' base unit
                    Me.Primary.Range = ""
                    Me.Primary.Value = Me.Primary.UnitValue
                Case Is > 0.001
                    Me.Primary.Range = "m"
                    Me.Primary.Value = Me.Primary.UnitValue * 1000 ' Milli
                Case Is > 0.000001
                    Me.Primary.Range = "µ"
                    Me.Primary.Value = Me.Primary.UnitValue * 1000000 ' Mikro
                Case Else
                    Me.Primary.Range = "n"
                    Me.Primary.Value = Me.Primary.UnitValue * 1000000000 ' Nano
            End Select
        End Sub
        ''' <summary>
        ''' Drops every 0x00 and 0xFF byte and keeps the rest in order. The list is pre-sized to the
        ''' input length, and empty input gives an empty array.
        ''' </summary>
        Private Function FixData(ByVal Data() As Byte) As Byte()
            Dim Kept As New List(Of Byte)(Data.Length)
            For i As Integer = 0 To Data.Length - 1
                If Data(i) > 0 AndAlso Data(i) < 255 Then
                    Kept.Add(Data(i))
                End If
            Next
            Return Kept.ToArray
        End Function

#End Region

#Region " PT40-75 Types "

        ''' <summary>
        ''' Filled by the ID property from the comma-separated identification reply. Valid is True
        ''' only after a successful parse; the default value returned on timeout has Valid False.
        ''' </summary>
        Public Structure IdInfo
            Public Manufacturer As String
            Public Model As String
            Public Serial As String
            Public Version As String
            Public Valid As Boolean
        End Structure

        ''' <summary>
        ''' Consumed by the LoggingConfig setter, which sends Samples and Interval as decimal text
        ''' after the target command.
        ''' </summary>
        Public Structure LogInfo
            Public Target As LoggingTarget
            Public Samples As Integer
            Public Interval As Integer
        End Structure

        ''' <summary>
        ''' Values stored in CurrentCommand while a request is outstanding; Read is the idle state
        ''' restored after every wait.
        ''' </summary>
        Private Enum CommandType
            Read
            Identification
            Measure
            Config
            MMemory
            Memory
            Time
            Unit
            IpAddress
            MacAddress
        End Enum

        Enum LoggingTarget
            Internal
            ExternalSD
            ExternalUSB
        End Enum

        ''' <summary>
        ''' Unknown is the first member and so the default value. The Config getter maps device
        ''' reply text onto these members, and the setter maps each member other than Unknown to a
        ''' CONF: command.
        ''' </summary>
        Public Enum ConfigType
            Unknown
            VoltDC
            VoltAC
            MVoltDC
            MVoltAC
            CurrentDC
            CurrentAC
            Resistance
            Frequency
            Capacitance
            Diode
            Continuity
            MCurrentDC
            MCurrentAC
            uCurrentDC
            uCurrentAC
            TCK
            TCJ
            TCR
            TCN
            TCB
            TCS
            TCT
            PT100
            PT500
            PT1000
            CU50
            NI120
        End Enum

#End Region

#Region " Remote Control Properties "

        ''' <summary>
        ''' Sends *IDN? and splits the reply on commas; at least four fields are needed, or indexing
        ''' throws. One specific manufacturer string is replaced by a display name. On timeout a
        ''' message is shown and Nothing is returned, which for this Structure is a default IdInfo.
        ''' </summary>
        Public ReadOnly Property ID() As IdInfo
            Get
                CurrentCommand = CommandType.Identification
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("*IDN?" & ControlChars.CrLf))
                ' WaitOne returns False when Timeout elapses without a reply; CurrentCommand goes
                ' back to Read in both branches.
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Dim Parts As String() = CommandResult.Split(","c)
                    Dim Result As New IdInfo
                    Result.Manufacturer = Parts(0)
                    Result.Model = Parts(1)
                    Result.Serial = Parts(2)
                    Result.Version = Parts(3)
                    Result.Valid = True
                    If Result.Manufacturer = "PECKTECH PRUEF-UND" Then
                        Result.Manufacturer = "TelviZa Prüf- und Messtechnik GmbH"
                    End If
                    Return Result
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' The getter skips the first three characters of the reply and parses the rest;
        ''' IPAddress.Parse throws on malformed text. The setter only writes IP:SET and does not
        ''' wait for a reply.
        ''' </summary>
        Public Property IpAddress() As Net.IPAddress
            Get
                CurrentCommand = CommandType.IpAddress
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("IP?" & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Return Net.IPAddress.Parse(CommandResult.Substring(3))
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return Nothing
                End If
            End Get
            Set(ByVal value As Net.IPAddress)
                App.Connection.Write(Enc.GetBytes("IP:SET " & value.ToString & ControlChars.CrLf))
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the reply after its first four characters. The setter upper-cases the
        ''' value and turns colons into dots, so "aa:bb" is sent as "AA.BB".
        ''' </summary>
        Public Property MacAddress() As String
            Get
                CurrentCommand = CommandType.MacAddress
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("MAC?" & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Return CommandResult.Substring(4)
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return Nothing
                End If
            End Get
            Set(ByVal value As String)
                value = value.ToUpper.Replace(":"c, "."c)
                App.Connection.Write(Enc.GetBytes("MAC:SET " & value & ControlChars.CrLf))
            End Set
        End Property

        ''' <summary>
        ''' The getter skips eight characters, then parses exactly "yyyy-MM-dd HH:mm" with App.ICul;
        ''' a timeout returns Nothing, which is the default DateTime. The setter sends the time with
        ''' dashes throughout and waits for an acknowledgement whose text it ignores.
        ''' </summary>
        Public Property Time() As DateTime
            Get
                CurrentCommand = CommandType.Time
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("TIME?" & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Return DateTime.ParseExact(CommandResult.Substring(8), "yyyy-MM-dd HH:mm", App.ICul)
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return Nothing
                End If
            End Get
            Set(ByVal value As DateTime)
                CurrentCommand = CommandType.Time
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("TIME:SET " & value.ToString("yyyy-MM-dd-HH-mm") & ControlChars.CrLf))
                CommandLock.WaitOne(Timeout, True)
                CurrentCommand = CommandType.Read
            End Set
        End Property

        ''' <summary>
        ''' Reply text must match exactly; unlisted text throws with the reply bytes. A timeout
        ''' returns Unknown, and so does the "Voltage mV" line that PreProcessData can inject.
        ''' </summary>
        Public Property Config() As ConfigType
            Get
                CurrentCommand = CommandType.Time
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("CONFIG?" & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Select Case CommandResult
                        Case "Voltage V DC" : Return ConfigType.VoltDC
                        Case "Voltage V AC" : Return ConfigType.VoltAC
                        Case "Voltage mV DC" : Return ConfigType.MVoltDC
                        Case "Voltage mV AC" : Return ConfigType.MVoltAC
                        Case "Current A DC" : Return ConfigType.CurrentDC
                        Case "Current A AC" : Return ConfigType.CurrentAC
                        Case "Resistance OHM" : Return ConfigType.Resistance
                        Case "Frequence Hz" : Return ConfigType.Frequency
                        Case "Capacitance pF" : Return ConfigType.Capacitance
                        Case "Diode V" : Return ConfigType.Diode
                        Case "Continue OHM" : Return ConfigType.Continuity
                        Case "Current mA DC" : Return ConfigType.MCurrentDC
                        Case "Current mA AC" : Return ConfigType.MCurrentAC
                        Case "Current uA DC" : Return ConfigType.uCurrentDC
                        Case "Current uA AC" : Return ConfigType.uCurrentAC
                        Case "Thermocouple K type" : Return ConfigType.TCK
                        Case "Thermocouple J type" : Return ConfigType.TCJ
                        Case "Thermocouple R type" : Return ConfigType.TCR
                        Case "Thermocouple N type" : Return ConfigType.TCN
                        Case "Thermocouple B type" : Return ConfigType.TCB
                        Case "Thermocouple S type" : Return ConfigType.TCS
                        Case "Thermocouple T type" : Return ConfigType.TCT
                        Case "RTD Pt100" : Return ConfigType.PT100
                        Case "RTD Pt500" : Return ConfigType.PT500
                        Case "RTD Pt1000" : Return ConfigType.PT1000
                        Case "RTD Cu50" : Return ConfigType.CU50
                        Case "RTD Ni120" : Return ConfigType.NI120
                        Case "Voltage mV" : Return ConfigType.Unknown ' When directly Readed
                        Case Else : Throw New UnknownDataException("Unknown config received!", Enc.GetBytes(CommandResult))
                    End Select
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return ConfigType.Unknown
                End If
            End Get
            Set(ByVal value As ConfigType)
                ' Each ConfigType maps to a short command token. Unknown, or any unmapped value,
                ' throws before anything is written, and the CONF: command is sent without waiting
                ' for a reply.
                Dim Command As String = ""
                Select Case value
                    Case ConfigType.VoltDC : Command = "VOLT"
                    Case ConfigType.VoltAC : Command = "VOLT:AC"
                    Case ConfigType.MVoltDC : Command = "MVOLT"
                    Case ConfigType.MVoltAC : Command = "MVOLT:AC"
                    Case ConfigType.CurrentDC : Command = "CURR"
                    Case ConfigType.CurrentAC : Command = "CURR:AC"
                    Case ConfigType.Resistance : Command = "RES"
                    Case ConfigType.Frequency : Command = "FREQ"
                    Case ConfigType.Capacitance : Command = "CAP"
                    Case ConfigType.Diode : Command = "DIOD"
                    Case ConfigType.Continuity : Command = "CONT"
                    Case ConfigType.MCurrentDC : Command = "MCUR"
                    Case ConfigType.MCurrentAC : Command = "MCUR:AC"
                    Case ConfigType.uCurrentDC : Command = "UCUR"
                    Case ConfigType.uCurrentAC : Command = "UCUR:AC"
                    Case ConfigType.TCK : Command = "TCK"
                    Case ConfigType.TCJ : Command = "TCJ"
                    Case ConfigType.TCR : Command = "TCR"
                    Case ConfigType.TCN : Command = "TCN"
                    Case ConfigType.TCB : Command = "TCB"
                    Case ConfigType.TCS : Command = "TCS"
                    Case ConfigType.TCT : Command = "TCT"
                    Case ConfigType.PT100 : Command = "PT1H"
                    Case ConfigType.PT500 : Command = "PT5H"
                    Case ConfigType.PT1000 : Command = "PT1K"
                    Case ConfigType.CU50 : Command = "CU50"
                    Case ConfigType.NI120 : Command = "NI1H"
                    Case Else : Throw New InvalidOperationException("Unknown config type!")
                End Select
                App.Connection.Write(Enc.GetBytes("CONF:" & Command & ControlChars.CrLf))
            End Set
        End Property

        ''' <summary>
        ''' The getter accepts only the CEL and FER replies. The setter accepts only "°C" or "°F"
        ''' and throws for any other text before writing.
        ''' </summary>
        Public Property TemperatureUnit() As String
            Get
                CurrentCommand = CommandType.Unit
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("UNIT?" & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Select Case CommandResult
                        Case "TEMP UNIT=CEL" : Return "°C"
                        Case "TEMP UNIT=FER" : Return "°F"
                        Case Else : Throw New UnknownDataException("Unknown degree unit!", Me.RawData)
                    End Select
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                    Return Nothing
                End If
            End Get
            Set(ByVal value As String)
                Select Case value
                    Case "°C" : App.Connection.Write(Enc.GetBytes("UNIT:C" & ControlChars.CrLf))
                    Case "°F" : App.Connection.Write(Enc.GetBytes("UNIT:F" & ControlChars.CrLf))
                    Case Else : Throw New InvalidOperationException("Unknown degree value!")
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Builds "&lt;target command&gt; &lt;Samples&gt;,&lt;Interval&gt;", so Internal with 100
        ''' samples at interval 5 sends "MEM:INTERNAL 100,5". Each target has its own expected
        ''' acknowledgement. Any other reply shows the timeout message when RawData is empty, and
        ''' otherwise throws.
        ''' </summary>
        Public WriteOnly Property LoggingConfig() As LogInfo
            Set(ByVal value As LogInfo)
                Dim Command As String, Result As String
                Select Case value.Target
                    Case LoggingTarget.Internal : Command = "MEM:INTERNAL" : Result = "INT Logger set OK" : CurrentCommand = CommandType.Memory
                    Case LoggingTarget.ExternalSD : Command = "MMEM:SD" : Result = "SD Logger set OK" : CurrentCommand = CommandType.MMemory
                    Case LoggingTarget.ExternalUSB : Command = "MMEM:USB" : Result = "USBdisk Logger set OK" : CurrentCommand = CommandType.MMemory
                    Case Else : Throw New InvalidOperationException("Unknown target!")
                End Select
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes(Command & " " & value.Samples.ToString(App.ICul) & "," & value.Interval.ToString(App.ICul) & ControlChars.CrLf))
                If CommandLock.WaitOne(Timeout, True) Then
                    CurrentCommand = CommandType.Read
                    Select Case CommandResult
                        Case Result
                        Case Else
                            If RawData Is Nothing OrElse RawData.Length = 0 Then
                                UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                            Else
                                Throw New UnknownDataException("Unknown response received!", RawData)
                            End If
                    End Select
                Else
                    CurrentCommand = CommandType.Read
                    UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Internal sends MEM:START and external sends MMEM:START. Only the reply "Logger Start" is
        ''' accepted; any other reply throws with its text, and a timeout shows a message.
        ''' </summary>
        Public Sub StartLog(ByVal Internal As Boolean)
            If Internal Then
                CurrentCommand = CommandType.Memory
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("MEM:START" & ControlChars.CrLf))
            Else
                CurrentCommand = CommandType.MMemory
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("MMEM:START" & ControlChars.CrLf))
            End If
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read
                Select Case CommandResult
                    Case "Logger Start"
                    Case Else
                        Throw New UnknownDataException("Unknown response during start logging command! """ & CommandResult & """")
                End Select
            Else
                CurrentCommand = CommandType.Read
                UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
            End If
        End Sub

        ''' <summary>
        ''' Mirrors StartLog with MEM:STOP or MMEM:STOP, expecting the reply "Logger Stop".
        ''' </summary>
        Public Sub StopLog(ByVal Internal As Boolean)
            If Internal Then
                CurrentCommand = CommandType.Memory
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("MEM:STOP" & ControlChars.CrLf))
            Else
                CurrentCommand = CommandType.MMemory
                CommandLock.Reset()
                App.Connection.Write(Enc.GetBytes("MMEM:STOP" & ControlChars.CrLf))
            End If
            If CommandLock.WaitOne(Timeout, True) Then
                CurrentCommand = CommandType.Read
                Select Case CommandResult
                    Case "Logger Stop"
                    Case Else
                        Throw New UnknownDataException("Unknown response during stop logging command! """ & CommandResult & """")
                End Select
            Else
                CurrentCommand = CommandType.Read
                UI.Helper.ShowExclaimation(App.L("RequestTimeout"))
            End If
        End Sub

        ''' <summary>
        ''' Count 0 or 1 sends READ:?, Integer.MaxValue sends READ:GOON for continuous output, and
        ''' any other count n sends READ:NUMBER n. It does not wait, because the readings return as
        ''' measurement blocks through PreProcessData rather than as command replies.
        ''' </summary>
        Public Sub Read(ByVal Count As Integer)
            CurrentCommand = CommandType.Read
            CommandLock.Reset()

            Dim Value As String
            Select Case Count
                Case 0, 1 : Value = "?"
                Case Integer.MaxValue : Value = "GOON"
                Case Else : Value = "NUMBER " & Count.ToString(App.ICul)
            End Select
            App.Connection.Write(Enc.GetBytes("READ:" & Value & ControlChars.CrLf))
        End Sub


#End Region

    End Class
End Namespace
