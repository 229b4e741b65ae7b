' Shows a modal dialog for a TelviZa 4075 meter. Load reads the meter's identity, clock, network
' addresses and temperature unit into the controls. The IP and MAC boxes are checked on every
' edit, and OK is enabled only while both are valid. The clock button writes the PC time to the
' meter at once. OnOk writes back only the values that differ from the meter and drops the
' connection when an address changed.
Imports System.Net
Imports System.Windows.Forms
Imports System.Drawing

Imports TelviZa.Devices

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class P4075SettingsDialog
	Inherits DialogBase
    
	Friend Sub New()
		Me.Image = Helper.GetImage("Settings_128.png")
		Me.Text = App.L("Devices.TelviZa4075.Settings.Title")
		Me.Help = App.L("Devices.TelviZa4075.Settings.Message")
		
		Me.Controls.AddRange(New Control() {
		                     lblManufacturer, txtManufacturer,
		                     lblModel, txtModel,
		                     lblSerial, txtSerial,
		                     lblVersion, txtVersion,
		                     lblClock, txtClock, btnClock,
		                     lblIP, txtIP,
		                     lblMAC, txtMAC,
		                     lblDegree, cboDegree
		                     })
		
		Me.lblManufacturer.AutoSize = true
		Me.lblManufacturer.Text     = App.L("Devices.TelviZa4075.Settings.Manufacturer")
		' Rows are stacked top to bottom, each placed IPadY below the previous box. The label is
		' nudged 2 pixels down to line up with its box's text. Base sizes are scaled by MulX/MulY.
		Me.lblManufacturer.Location = new Point(Helper.OPadX, Helper.OPadY + 2)
		Me.txtManufacturer.Bounds   = New Rectangle(CInt(140*Helper.MulX), Helper.OPadY, CInt(210*Helper.MulX), CInt(21*Helper.MulY))
		Me.txtManufacturer.ReadOnly = True
		
		Me.lblModel.AutoSize = true
		Me.lblModel.Text     = App.L("Devices.TelviZa4075.Settings.Model")
		Me.lblModel.Location = New Point(Me.lblManufacturer.Left, Me.txtManufacturer.Bottom + Helper.IPadY)
		' Every later box copies txtManufacturer's left edge, width and height, so changing that
		' one rectangle moves the whole column.
		Me.txtModel.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblModel.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		Me.txtModel.ReadOnly = True
		
		Me.lblSerial.AutoSize = true
		Me.lblSerial.Text     = App.L("Devices.TelviZa4075.Settings.Serial")
		Me.lblSerial.Location = New Point(Me.lblManufacturer.Left, Me.txtModel.Bottom + Helper.IPadY)
		Me.txtSerial.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblSerial.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		Me.txtSerial.ReadOnly = True
		
		Me.lblVersion.AutoSize = true
		Me.lblVersion.Text     = App.L("Devices.TelviZa4075.Settings.Version")
		Me.lblVersion.Location = New Point(Me.lblManufacturer.Left, Me.txtSerial.Bottom + Helper.IPadY)
		Me.txtVersion.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblVersion.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		Me.txtVersion.ReadOnly = True
		
		Me.lblClock.AutoSize = true
		Me.lblClock.Text     = App.L("Devices.TelviZa4075.Settings.Clock")
		Me.lblClock.Location = New Point(Me.lblManufacturer.Left, Me.txtVersion.Bottom + Helper.IPadY)
		Me.txtClock.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblClock.Top, CInt(120*Helper.MulX), Me.txtManufacturer.Height)
		Me.txtClock.ReadOnly = True
		' The clock box is 120 wide, then a gap of IPadX, then the button is 90 minus IPadX wide.
		' Together they span 120 + 90 = 210 (times MulX), the same as the full-width boxes, apart
		' from CInt rounding.
		Me.btnClock.Bounds   = New Rectangle(Me.txtClock.Right + Helper.IPadX, Me.lblClock.Top, CInt(90*Helper.MulX) - Helper.IPadX, Me.txtManufacturer.Height)
		Me.btnClock.Text     = App.L("Devices.TelviZa4075.Settings.SetClock")
		Me.btnClock.BackColor= SystemColors.Control
		Me.btnClock.UseVisualStyleBackColor = True
		
		Me.lblIP.AutoSize = true
		Me.lblIP.Text     = App.L("Devices.TelviZa4075.Settings.IP")
		Me.lblIP.Location = New Point(Me.lblManufacturer.Left, Me.txtClock.Bottom + Helper.IPadY)
		Me.txtIP.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblIP.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		Me.lblMAC.AutoSize = true
		Me.lblMAC.Text     = App.L("Devices.TelviZa4075.Settings.MAC")
		Me.lblMAC.Location = New Point(Me.lblManufacturer.Left, Me.txtIP.Bottom + Helper.IPadY)
		Me.txtMAC.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblMAC.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		
		Me.lblDegree.AutoSize = true
		Me.lblDegree.Text     = App.L("Devices.TelviZa4075.Settings.DegreeMode")
		Me.lblDegree.Location = New Point(Me.lblManufacturer.Left, Me.txtMAC.Bottom + Helper.IPadY)
		Me.cboDegree.Bounds   = New Rectangle(Me.txtManufacturer.Left, Me.lblDegree.Top, Me.txtManufacturer.Width, Me.txtManufacturer.Height)
		' The localized text is split on CR and LF characters with empty entries removed, so a
		' CRLF-separated string gives one item per line. Line order matters, because index 0 means
		' °C and index 1 means °F in both Load and OnOk.
		Me.cboDegree.Items.AddRange(App.L("Devices.TelviZa4075.Settings.DegreeModes").Split(ControlChars.CrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
		Me.cboDegree.DropDownStyle = ComboBoxStyle.DropDownList
		
		Me.ApplyLayout()
	End Sub
	Private Sub P4075SettingsDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		' DirectCast throws unless App.Device is a TelviZa_4075.
		Dim meter As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)
		
		' These assignments raise TextChanged on the IP and MAC boxes, which validates the meter's
		' own values before the user edits anything.
		Dim id As TelviZa_4075.IdInfo = meter.ID
		txtManufacturer.Text = id.Manufacturer
		txtModel.Text        = id.Model
		txtSerial.Text       = id.Serial
		txtVersion.Text      = id.Version
		txtIP.Text           = meter.IpAddress.ToString()
		txtMAC.Text          = meter.MacAddress
		txtClock.Text        = meter.Time.ToString( App.L("DateTimeFormat"), App.SCul )
		' Any other unit string leaves SelectedIndex at -1. OnOk then leaves the unit unchanged.
		Select Case meter.TemperatureUnit
			Case "°C"
				cboDegree.SelectedIndex = 0
			Case "°F"
				cboDegree.SelectedIndex = 1
		End Select
	End Sub
	
	''' <summary>
	''' Focus starts on the clock button rather than on the first editable box.
	''' </summary>
	Private Sub P4075SettingsDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
		Me.btnClock.Focus()
	End Sub
	
	Private Sub btnClock_Click(sender As Object, e As EventArgs) Handles btnClock.Click
		Dim meter As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)
		
		If MsgBox(App.L("Devices.TelviZa4075.Settings.AccurateSetTime"), MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
			btnClock.Text = App.L("Devices.TelviZa4075.Settings.SetClockWait")
			' DoEvents lets the button repaint with the wait text before the blocking sleep below.
			Application.DoEvents()
			' Waits until roughly the next whole minute. At 12:00:45, Second is 45, so it sleeps
			' (60-45)*1000 = 15000 ms. Milliseconds already past in the current second are not
			' subtracted.
			Threading.Thread.Sleep( (60-DateTime.Now.Second) * 1000 )
			btnClock.Text = App.L("Devices.TelviZa4075.Settings.SetClock")
		End If
		' This runs on both answers. Choosing No writes the current time immediately, without
		' waiting.
		meter.Time = DateTime.Now
		' The box is refreshed by reading the time back from the meter, not from the value just
		' written.
		txtClock.Text = meter.Time.ToString( App.L("DateTimeFormat"), App.SCul )
	End Sub
	
	''' <summary>
	''' Both flags start True and are recomputed by the TextChanged handlers. OK therefore depends
	''' on the latest state of both boxes.
	''' </summary>
	Private IpValid  As Boolean = true
	Private MacValid As Boolean = true
	
	Private Sub txtIP_TextChanged(sender As Object, e As EventArgs) Handles txtIP.TextChanged
		Me.IpValid = False
		Dim addr As IPAddress = Nothing
		' All three tests must pass: the App.IpTest regex match is non-empty, the text parses, and
		' the address is IPv4. For example, "::1" parses but is InterNetworkV6, so it is rejected.
		If App.IpTest.Match(txtIP.Text).Length > 0 AndAlso IPAddress.TryParse(txtIP.Text, addr) AndAlso addr.AddressFamily = Sockets.AddressFamily.InterNetwork Then
			Me.IpValid = True
		End If
		If Me.IpValid Then
			Me.txtIP.ForeColor = Me.ForeColor
		Else
			Me.txtIP.ForeColor = Color.Red
		End If
		Me.OkEnabled = (Me.IpValid AndAlso Me.MacValid)
	End Sub
	
	Private Sub txtMAC_TextChanged(sender As Object, e As EventArgs) Handles txtMAC.TextChanged
		Me.MacValid = False
		If App.MacTest.Match(txtMAC.Text).Length > 0 Then
			Me.MacValid = True
		End If
		If Me.MacValid Then
			Me.txtMAC.ForeColor = Me.ForeColor
		Else
			Me.txtMAC.ForeColor = Color.Red
		End If
		Me.OkEnabled = (Me.IpValid AndAlso Me.MacValid)
	End Sub
	
	''' <summary>
	''' Current values are read from the meter first, so only changed settings are written. A unit
	''' change alone does not trigger a reconnect.
	''' </summary>
	Protected Overrides Sub OnOk()
		Dim meter As TelviZa_4075 = DirectCast(App.Device, TelviZa_4075)
		
		Dim reconnect As Boolean
		Dim mac  As String    = meter.MacAddress
		Dim ip   As IPAddress = meter.IpAddress
		Dim unit As String    = meter.TemperatureUnit
		
		If Me.txtMAC.Text <> mac Then
			meter.MacAddress = Me.txtMAC.Text
			reconnect = True
		End If
		If Me.txtIP.Text <> ip.ToString() Then
			' When IpValid is True, the text has already passed TryParse in txtIP_TextChanged.
			meter.IpAddress = IPAddress.Parse(Me.txtIP.Text)
			reconnect = True
		End If
		
		If (Me.cboDegree.SelectedIndex = 0 AndAlso unit <> "°C") _
			OrElse (Me.cboDegree.SelectedIndex = 1 AndAlso unit <> "°F") Then
			Select Case Me.cboDegree.SelectedIndex
				Case 0
					meter.TemperatureUnit = "°C"
				Case 1
					meter.TemperatureUnit = "°F"
			End Select
		End If
		
		' Disconnect runs last, after every property write has been made.
		If reconnect Then App.Connection.Disconnect
	End Sub
End Class
End Namespace
