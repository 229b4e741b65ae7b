Imports TelviZa.Devices
Imports System.Net
Imports System.Net.Sockets

Namespace TelviZa.UI
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class IntervalDialog : Inherits DialogBase
        Private lblValue As New Label, dtpValue As New DateTimePicker

        Friend Sub New()
            Image = Helper.GetImage("Interval_128.png")
            Text = App.L.Item("TriggerDialogs.IntervalTitle")
            Help = App.L.Item("TriggerDialogs.IntervalMessage")
            Controls.AddRange(New Control() {lblValue, dtpValue})

            With lblValue
                .AutoSize = True
                .BackColor = Color.White
                .Text = App.L.Item("TriggerDialogs.Value")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With

            dtpValue.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY,
                                         CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            dtpValue.Format = DateTimePickerFormat.Time
            dtpValue.ShowUpDown = True

            ApplyLayout()
        End Sub

        ''' <summary>
        ''' Only hours, minutes and seconds pass through; the picker's date part is ignored on read
        ''' and fixed on write.
        ''' </summary>
        Friend Property Interval() As TimeSpan
            Get
                Return New TimeSpan(dtpValue.Value.Hour, dtpValue.Value.Minute, dtpValue.Value.Second)
            End Get
            Set(ByVal Value As TimeSpan)
                ' Days and milliseconds are dropped, so 26 hours reads back as 2 hours. A negative
                ' Value makes the Date constructor throw.
                dtpValue.Value = New Date(2000, 1, 1, Value.Hours, Value.Minutes, Value.Seconds)
            End Set
        End Property
    End Class

    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class NetworkDialog : Inherits DialogBase
        Private lblIP As New Label
        Private WithEvents txtIP As New TextBox
        Private lblPort As New Label, nudPort As New NumericUpDown
        ''' <summary>
        ''' This value cannot be edited in the dialog; it keeps the prefix from the last Settings
        ''' assignment, or UDP if none.
        ''' </summary>
        Private Protocol As String = "UDP"

        Friend Sub New()
            Image = Helper.GetImage("Connect_128.png")
            Text = App.L.Item("ConnectLanDialog.Title")
            Help = App.L.Item("ConnectLanDialog.Message")
            Controls.AddRange(New Control() {lblIP, txtIP, lblPort, nudPort})

            With lblIP
                .AutoSize = True
                .Text = App.L.Item("ConnectLanDialog.IP")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With

            txtIP.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY,
                                         CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))

            With lblPort
                .AutoSize = True
                .Text = App.L.Item("ConnectLanDialog.Port")
                .Location = New Point(Helper.OPadX, txtIP.Bottom + Helper.IPadY + 2)
            End With

            nudPort.Bounds = New Rectangle(txtIP.Left, txtIP.Bottom + Helper.IPadY,
                                           txtIP.Width, txtIP.Height)
            nudPort.DecimalPlaces = 0
            nudPort.Minimum = Decimal.Zero
            nudPort.Maximum = 65535

            ApplyLayout()
        End Sub

        Private Sub txtIP_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtIP.TextChanged
            Dim IsValidAddress As Boolean = False
            Dim Address As IPAddress = Nothing
            ' The address counts as valid only when App.IpTest finds a non-empty match, IPAddress
            ' parses the text, and the result is IPv4, so an IPv6 address is rejected even if it
            ' parses.
            If App.IpTest.Match(txtIP.Text).Length > 0 AndAlso
                IPAddress.TryParse(txtIP.Text, Address) AndAlso
                Address.AddressFamily = AddressFamily.InterNetwork Then IsValidAddress = True

            If IsValidAddress Then
                txtIP.ForeColor = ForeColor
            Else
                txtIP.ForeColor = Color.Red
            End If
            ' Assigning Settings sets txtIP.Text, so a loaded address that differs from the
            ' current text is checked here the same way.
            OkEnabled = IsValidAddress
        End Sub

        Friend Property Settings() As String
            Get
                Return Protocol & "://" & txtIP.Text & ":" & nudPort.Value.ToString()
            End Get
            Set(ByVal Value As String)
                Protocol = Value.Substring(0, Value.IndexOf("://"))
                txtIP.Text = Value.Substring(Protocol.Length + 3,
                                             Value.LastIndexOf(":"c) - Protocol.Length - 3)
                ' The port text must convert to a Decimal between 0 and 65535, or the
                ' NumericUpDown assignment throws.
                nudPort.Value = CDec(Value.Substring(Protocol.Length + txtIP.Text.Length + 4))
            End Set
        End Property
    End Class
End Namespace
