Namespace TelviZa.UI

    ''' <summary>
    ''' Slect Interface and port to start Server on. Shows own IPs
    ''' </summary>
    ''' 
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class StartServerDialog : Inherits DialogBase

        Private lblInterfaceText As New Label
        Private cbInterface As New ComboBox
        Private lblPortText As New Label
        Private WithEvents nudPort As New NumericUpDown
        Private grpIPs As New GroupBox
        Private WithEvents lvIPs As New ListView

        Friend Sub New()
            Image = Helper.GetImage("Start_Server_128.png")
            Text = App.L.Item("StartServerDialog.Title")
            Help = App.L.Item("StartServerDialog.Message")
            OkText = App.L.Item("StartServerDialog.StartServer")
            OkOnly = True
            ' The list view is not added here; it lives inside the group box.
            Controls.AddRange(New Control() {lblInterfaceText, cbInterface, lblPortText, nudPort, grpIPs})

            With lblInterfaceText
                .AutoSize = True
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
                .Text = App.L.Item("StartServerDialog.Interface")
            End With
            With cbInterface
                .Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
                .DropDownStyle = ComboBoxStyle.DropDownList
            End With
            With lblPortText
                .AutoSize = True
                .Location = New Point(Helper.OPadX, cbInterface.Bottom + Helper.IPadY + 2)
                .Text = App.L.Item("StartServerDialog.Port")
            End With
            With nudPort
                .Bounds = New Rectangle(cbInterface.Left, cbInterface.Bottom + Helper.IPadY, cbInterface.Width, cbInterface.Height)
                ' This limits the port to 1–65535.
                .Maximum = UInt16.MaxValue
                .Minimum = 1
            End With
            With grpIPs
                ' The group box spans from the left pad to the port box's right edge, with a fixed
                ' 100-pixel height that is not scaled.
                .Bounds = New Rectangle(Helper.OPadX, nudPort.Bottom + Helper.IPadY, nudPort.Right - Helper.OPadX, 100)
                .Text = String.Format(App.ICul, App.L.Item("StartServerDialog.YourIPs"), System.Environment.MachineName)
            End With
            With lvIPs
                .View = View.List
                ' The list view takes the group's client area, with its top pushed down 20 scaled
                ' units to clear the caption.
                .Bounds = Rectangle.FromLTRB(Helper.IPadX, CInt(20 * Helper.MulY), grpIPs.ClientRectangle.Width - Helper.IPadX, grpIPs.ClientRectangle.Height - Helper.IPadY)
                .MultiSelect = False
                ' Sorting compares the item text, so addresses are ordered as strings, not
                ' numerically.
                .Sorting = SortOrder.Descending
                grpIPs.Controls.Add(lvIPs)
            End With

            ApplyLayout()
        End Sub

        Private Sub Me_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim _ipProps As System.Net.NetworkInformation.UnicastIPAddressInformationCollection
            cbInterface.Items.Clear()
            ' The wildcard entry comes first and is the one selected after loading.
            cbInterface.Items.Add("0.0.0.0    " & App.L.Item("StartServerDialog.AnyInterface"))
            For Each _netIf As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                ' Loopback, tunnel and down interfaces are skipped, and so are those without an
                ' IPv4 address.
                If _netIf.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Loopback OrElse _
                   _netIf.NetworkInterfaceType = Net.NetworkInformation.NetworkInterfaceType.Tunnel OrElse _
                   _netIf.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up OrElse _
                   _netIf.GetIPProperties.UnicastAddresses.Count <= 0 OrElse _
                   Not _netIf.GetIPProperties.UnicastAddresses.Cast(Of Net.NetworkInformation.UnicastIPAddressInformation).Any(Function(A) A.Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork) Then Continue For
                _ipProps = _netIf.GetIPProperties.UnicastAddresses
                For Each _ipInfo As Net.NetworkInformation.UnicastIPAddressInformation In _ipProps
                    ' An interface that passed the filter above can still carry IPv6 addresses, so
                    ' each address is checked again here.
                    If _ipInfo.Address.AddressFamily <> Net.Sockets.AddressFamily.InterNetwork Then Continue For
                    cbInterface.Items.Add(_ipInfo.Address.ToString & "    " & _netIf.Name)
                    ' Only addresses starting with "192.168." are drawn in bold; every other
                    ' address uses the default font.
                    If _ipInfo.Address.ToString.StartsWith("192.168.") Then
                        lvIPs.Items.Add(_ipInfo.Address.ToString).Font = Helper.BoldFont
                    Else
                        lvIPs.Items.Add(_ipInfo.Address.ToString)
                    End If
                Next
            Next
            cbInterface.SelectedIndex = 0
            ' If App.Connection.Port is outside 1–65535, this assignment throws
            ' ArgumentOutOfRangeException.
            nudPort.Value = App.Connection.Port
        End Sub

        Private Sub nudPort_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles nudPort.GotFocus
            ' This selects the whole shown number, so typing replaces it; for port 8080 it selects
            ' 4 characters.
            nudPort.Select(0, nudPort.Value.ToString(App.ICul).Length)
        End Sub

        Friend ReadOnly Property IFaceIP() As String
            Get
                Dim _text As String = cbInterface.SelectedItem.ToString()
                Return _text.Substring(0, _text.IndexOf(" ", StringComparison.Ordinal))
            End Get
        End Property
        Friend ReadOnly Property Port() As Integer
            Get
                ' The box has no decimal places, so the conversion is exact.
                Return CInt(nudPort.Value)
            End Get
        End Property

    End Class


End Namespace
