' A settings dialog for one meter model. It shows the device's identity fields read-only and lets
' the user edit its IPv4 address, MAC address and temperature unit, and set its clock. The
' constructor lays the controls out in one labelled column. Load fills them from App.Device, cast
' to TelviZa_4075. The IP and MAC TextChanged handlers share two validity flags that together
' switch the OK button on or off. OnOk writes back only values that differ from the device's, and
' drops the connection after an IP or MAC change. The clock button writes the device time at once,
' whether or not the dialog is later confirmed.
Imports DMM.DataFrames

Namespace DMM.UI

    ''' <summary>
    ''' Show device settings for TelviZa 4075.
    ''' </summary>
    ''' 
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class P4075SettingsDialog : Inherits DialogBase

        Private lblManufacturer As New Label
        Private txtManufacturer As New TextBox
        Private lblModel As New Label
        Private txtModel As New TextBox
        Private lblSerial As New Label
        Private txtSerial As New TextBox
        Private lblVersion As New Label
        Private txtVersion As New TextBox
        Private lblClock As New Label
        Private txtClock As New TextBox
        Private WithEvents btnClock As New Button
        Private lblIP As New Label
        Private WithEvents txtIP As New TextBox
        Private lblMAC As New Label
        Private WithEvents txtMAC As New TextBox
        Private lblDegree As New Label
        Private WithEvents cboDegree As New ComboBox

        ''' <summary>
        ''' Both flags start True so OK is usable until an edit fails validation; each TextChanged
        ''' handler updates only its own flag, and OK depends on both.
        ''' </summary>
        Private IpValid As Boolean = True
        Private MacValid As Boolean = True

        Friend Sub New()
            Image = Helper.GetImage("Settings_128.png")
            Text = App.L.Item("Devices.TelviZa4075.Settings.Title")
            Help = App.L.Item("Devices.TelviZa4075.Settings.Message")
            Controls.AddRange(New Control() {lblManufacturer, txtManufacturer, lblModel, txtModel, lblSerial, txtSerial, lblVersion, txtVersion, lblClock, txtClock, btnClock, lblIP, txtIP, lblMAC, txtMAC, lblDegree, cboDegree})

            With lblManufacturer
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.Manufacturer")
                ' The label sits 2 pixels below the text box top so its text lines up with the
                ' box's text.
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With
            With txtManufacturer
                ' This box sets the column for the whole form: every later field reuses its Left,
                ' Width and Height, so moving or resizing it moves them all.
                .Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
                .ReadOnly = True
            End With
            With lblModel
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.Model")
                ' Each row starts IPadY below the bottom of the previous box, and the box on that
                ' row takes the label's Top.
                .Location = New Point(lblManufacturer.Left, txtManufacturer.Bottom + Helper.IPadY)
            End With
            With txtModel
                .Bounds = New Rectangle(txtManufacturer.Left, lblModel.Top, txtManufacturer.Width, txtManufacturer.Height)
                .ReadOnly = True
            End With
            With lblSerial
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.Serial")
                .Location = New Point(lblManufacturer.Left, txtModel.Bottom + Helper.IPadY)
            End With
            With txtSerial
                .Bounds = New Rectangle(txtManufacturer.Left, lblSerial.Top, txtManufacturer.Width, txtManufacturer.Height)
                .ReadOnly = True
            End With
            With lblVersion
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.Version")
                .Location = New Point(lblManufacturer.Left, txtSerial.Bottom + Helper.IPadY)
            End With
            With txtVersion
                .Bounds = New Rectangle(txtManufacturer.Left, lblVersion.Top, txtManufacturer.Width, txtManufacturer.Height)
                .ReadOnly = True
            End With
            With lblClock
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.Clock")
                .Location = New Point(lblManufacturer.Left, txtVersion.Bottom + Helper.IPadY)
            End With
            With txtClock
                ' The clock box is narrower so the button fits beside it in the same 210-unit
                ' width: the button's right edge is left + 120·MulX + IPadX + 90·MulX − IPadX =
                ' left + 210·MulX, which matches the other boxes.
                .Bounds = New Rectangle(txtManufacturer.Left, lblClock.Top, CInt(120 * Helper.MulX), txtManufacturer.Height)
                .ReadOnly = True
            End With
            With btnClock
                .Bounds = New Rectangle(txtClock.Right + Helper.IPadX, lblClock.Top, CInt(90 * Helper.MulX) - Helper.IPadX, txtManufacturer.Height)
                .Text = App.L.Item("Devices.TelviZa4075.Settings.SetClock")
                .BackColor = SystemColors.Control
                .UseVisualStyleBackColor = True
            End With
            With lblIP
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.IP")
                .Location = New Point(lblManufacturer.Left, txtClock.Bottom + Helper.IPadY)
            End With
            With txtIP
                .Bounds = New Rectangle(txtManufacturer.Left, lblIP.Top, txtManufacturer.Width, txtManufacturer.Height)
            End With
            With lblMAC
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.MAC")
                .Location = New Point(lblManufacturer.Left, txtIP.Bottom + Helper.IPadY)
            End With
            With txtMAC
                .Bounds = New Rectangle(txtManufacturer.Left, lblMAC.Top, txtManufacturer.Width, txtManufacturer.Height)
            End With
            With lblDegree
                .AutoSize = True
                .Text = App.L.Item("Devices.TelviZa4075.Settings.DegreeMode")
                .Location = New Point(lblManufacturer.Left, txtMAC.Bottom + Helper.IPadY)
            End With
            With cboDegree
                .Bounds = New Rectangle(txtManufacturer.Left, lblDegree.Top, txtManufacturer.Width, txtManufacturer.Height)
                ' The unit names come from one localized string split on CR and LF characters with
                ' empty pieces dropped, so "°C\r\n°F" gives two items. Load and OnOk read index 0
                ' as °C and index 1 as °F, so the localized lines must keep that order.
                .Items.AddRange(App.L.Item("Devices.TelviZa4075.Settings.DegreeModes").Split(ControlChars.CrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With

            ApplyLayout()
        End Sub

        Private Sub P4075SettingsDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' DirectCast throws InvalidCastException unless App.Device is a TelviZa_4075, so this
            ' dialog suits only that device.
            Dim _dmm As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)
            ' The identity block is read once, and its four fields fill the read-only boxes.
            Dim idInfo As TelviZa_4075.IdInfo = _dmm.ID

            txtManufacturer.Text = idInfo.Manufacturer
            txtModel.Text = idInfo.Model
            txtSerial.Text = idInfo.Serial
            txtVersion.Text = idInfo.Version

            ' Assigning Text here raises TextChanged, so the device's own IP and MAC are validated
            ' at once; if either fails, OK starts disabled.
            txtIP.Text = _dmm.IpAddress.ToString
            txtMAC.Text = _dmm.MacAddress
            txtClock.Text = _dmm.Time.ToString(App.L.Item("DateTimeFormat"), App.SCul)
            ' Any other unit string leaves SelectedIndex at −1, and OnOk then changes nothing.
            Select Case _dmm.TemperatureUnit
                Case "°C" : cboDegree.SelectedIndex = 0
                Case "°F" : cboDegree.SelectedIndex = 1
            End Select
        End Sub

        Private Sub P4075SettingsDialog_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
            btnClock.Focus()
        End Sub

        Private Sub btnClock_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClock.Click
            Dim _dmm As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)

            ' Answering Yes waits until the next full minute before writing, so the time sent has
            ' seconds near zero. For example, at 10:15:45 it sleeps (60 − 45) × 1000 = 15000 ms,
            ' and at second 0 it waits a full 60 s.
            If MsgBox(App.L.Item("Devices.TelviZa4075.Settings.AccurateSetTime"), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                btnClock.Text = App.L.Item("Devices.TelviZa4075.Settings.SetClockWait")
                ' Sleep blocks the UI thread, so DoEvents runs first to let the "wait" caption
                ' paint before the freeze.
                Application.DoEvents()
                Threading.Thread.Sleep((60 - Date.Now.Second) * 1000)
                btnClock.Text = App.L.Item("Devices.TelviZa4075.Settings.SetClock")
            End If

            ' The time is written on either answer, and is then read back from the device for
            ' display.
            _dmm.Time = Date.Now
            txtClock.Text = _dmm.Time.ToString(App.L.Item("DateTimeFormat"), App.SCul)
        End Sub

        Private Sub txtIP_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtIP.TextChanged
            IpValid = False
            Dim _ip As System.Net.IPAddress = Nothing
            ' An address passes only if App.IpTest yields a non-empty match, IPAddress.TryParse
            ' accepts it, and it is IPv4. An IPv6 text such as "::1" is rejected even though it
            ' parses.
            If App.IpTest.Match(txtIP.Text).Length > 0 AndAlso _
               System.Net.IPAddress.TryParse(txtIP.Text, _ip) AndAlso _
               _ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then IpValid = True
            ' The valid colour is the dialog's own ForeColor, not a fixed colour.
            If IpValid Then txtIP.ForeColor = ForeColor Else txtIP.ForeColor = Color.Red
            OkEnabled = If(IpValid AndAlso MacValid, True, False)
        End Sub
        Private Sub txtMAC_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMAC.TextChanged
            MacValid = False
            ' The MAC is checked only against App.MacTest, with no further parsing.
            If App.MacTest.Match(txtMAC.Text).Length > 0 Then MacValid = True
            If MacValid Then txtMAC.ForeColor = ForeColor Else txtMAC.ForeColor = Color.Red
            OkEnabled = If(IpValid AndAlso MacValid, True, False)
        End Sub
        Protected Overrides Sub OnOk()
            Dim _dmm As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)
            ' These hold the device's current values and serve as the baseline for the comparisons
            ' below.
            Dim _newMac As String = _dmm.MacAddress
            Dim _newIP As System.Net.IPAddress = _dmm.IpAddress
            Dim _newDeg As String = _dmm.TemperatureUnit
            Dim _changed As Boolean = False

            If txtMAC.Text <> _newMac Then
                _dmm.MacAddress = txtMAC.Text
                _changed = True
            End If
            ' The comparison is textual against IPAddress.ToString, so a text that parses to the
            ' same address but is written differently still counts as a change. Parse works on the
            ' same text that TryParse accepted when OK was enabled.
            If txtIP.Text <> _newIP.ToString Then
                _dmm.IpAddress = System.Net.IPAddress.Parse(txtIP.Text)
                _changed = True
            End If
            ' The first two cases have empty bodies and match "no change". Only Case Else writes a
            ' new unit, and it does not set _changed, so a unit change alone keeps the connection
            ' open.
            Select Case True
                Case cboDegree.SelectedIndex = 0 AndAlso _newDeg = "°C"
                Case cboDegree.SelectedIndex = 1 AndAlso _newDeg = "°F"
                Case Else
                    Select Case cboDegree.SelectedIndex
                        Case 0 : _dmm.TemperatureUnit = "°C"
                        Case 1 : _dmm.TemperatureUnit = "°F"
                    End Select
            End Select
            ' Only a MAC or IP change ends the connection.
            If _changed Then App.Connection.Disconnect()
        End Sub
    End Class


End Namespace
