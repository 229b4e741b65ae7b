Imports System.Windows.Forms

Namespace TelviZa.UI
Partial Class P4075SettingsDialog
	Private lblManufacturer As New Label()
	Private txtManufacturer As New TextBox()
	Private lblModel As New Label()
	Private txtModel As New TextBox()
	Private lblSerial As New Label()
	Private txtSerial As New TextBox()
	Private lblVersion As New Label()
	Private txtVersion As New TextBox()
	Private lblClock As New Label()
	Private txtClock As New TextBox()
	Private WithEvents btnClock As New Button()
	Private lblIP As New Label()
	Private WithEvents txtIP As New TextBox()
	Private lblMAC As New Label()
	Private WithEvents txtMAC As New TextBox()
	Private lblDegree As New Label()
	Private WithEvents cboDegree As New ComboBox()
End Class
End Namespace
