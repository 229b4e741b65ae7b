Imports System.IO
Imports System.Reflection
Imports TelviZa.Core.NativeTypes

Namespace TelviZa.UI
    ''' <summary>
    ''' Creates a shortcut that starts the program with the command-line options MainForm_Shown
    ''' reads: /DEVICE, /CONNECT, /COMPORT, /NETCONNECT, /NETSERVER and /NETCLIENT.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class ShortcutDialog : Inherits DialogBase
        ''' <summary>
        ''' Each label sits at the left margin, two pixels below the top of its input so the texts
        ''' line up. Each input starts at cbDevice's left and, below cbDevice, takes its width and
        ''' height.
        ''' </summary>
        Private lblDevice As New Label
        Private WithEvents cbDevice As New ComboBox
        Private WithEvents chkConnect As New CheckBox
        Private lblComPort As New Label
        Private WithEvents cbComPort As New ComboBox
        Private lblNetConnect As New Label
        Private WithEvents txtNetConnect As New TextBox
        Private lblNetServer As New Label
        Private WithEvents txtNetServer As New TextBox
        Private lblNetClient As New Label
        Private WithEvents txtNetClient As New TextBox
        Private lblCommandLine As New Label, txtCommandLine As New TextBox

        ''' <summary>
        ''' Rows are placed top-down, each one from the Bottom of the control above it, so moving or
        ''' removing a row means re-anchoring the row under it.
        ''' </summary>
        Friend Sub New()
            Image = Helper.GetImage("Connect_128.png")
            Text = App.L.Item("ShortcutDialog.Title")
            Help = App.L.Item("ShortcutDialog.Message")
            Controls.AddRange(New Control() {lblDevice, cbDevice, chkConnect, lblComPort, cbComPort, lblNetConnect, txtNetConnect,
                                             lblNetServer, txtNetServer, lblNetClient, txtNetClient, lblCommandLine, txtCommandLine})

            With lblDevice
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.Device")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With
            ' Base sizes are multiplied by Helper.MulX and MulY. For example, with MulX 1.25 the
            ' left edge is 175 and the width 262.5, which CInt rounds to even, giving 262.
            cbDevice.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            cbDevice.DropDownStyle = ComboBoxStyle.DropDownList
            ' Sorting makes the list order independent of the order GetTypes returns.
            cbDevice.Sorted = True
            ' Every model class, by its class name as /DEVICE takes it.
            For Each T As Type In Assembly.GetExecutingAssembly.GetTypes
                ' IsSubclassOf leaves out Devices.Device itself, and the IsAbstract check leaves
                ' out abstract intermediates, so only classes that can be instantiated are
                ' offered.
                If T.IsSubclassOf(GetType(Devices.Device)) AndAlso Not T.IsAbstract Then cbDevice.Items.Add(T.Name)
            Next
            ' Preselects the model currently in use, by the same class name the list holds.
            cbDevice.SelectedItem = App.Device.GetType.Name

            With chkConnect
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.Connect")
                .Location = New Point(cbDevice.Left, cbDevice.Bottom + Helper.IPadY)
            End With

            With lblComPort
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.ComPort")
                .Location = New Point(Helper.OPadX, chkConnect.Bottom + Helper.IPadY + 2)
            End With
            cbComPort.Bounds = New Rectangle(cbDevice.Left, chkConnect.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)
            ' DropDown rather than DropDownList, so a port missing from the list can still be
            ' typed.
            cbComPort.DropDownStyle = ComboBoxStyle.DropDown
            ' The port list is read once, when the dialog is built.
            cbComPort.Items.AddRange(IO.Ports.SerialPort.GetPortNames)

            With lblNetConnect
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.NetConnect")
                .Location = New Point(Helper.OPadX, cbComPort.Bottom + Helper.IPadY + 2)
            End With
            txtNetConnect.Bounds = New Rectangle(cbDevice.Left, cbComPort.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)

            With lblNetServer
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.NetServer")
                .Location = New Point(Helper.OPadX, txtNetConnect.Bottom + Helper.IPadY + 2)
            End With
            txtNetServer.Bounds = New Rectangle(cbDevice.Left, txtNetConnect.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)

            With lblNetClient
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.NetClient")
                .Location = New Point(Helper.OPadX, txtNetServer.Bottom + Helper.IPadY + 2)
            End With
            txtNetClient.Bounds = New Rectangle(cbDevice.Left, txtNetServer.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)

            With lblCommandLine
                .AutoSize = True
                .Text = App.L.Item("ShortcutDialog.CommandLine")
                .Location = New Point(Helper.OPadX, txtNetClient.Bottom + Helper.OPadY)
            End With
            ' Under its label and across the dialog, since the line gets long.
            txtCommandLine.Bounds = New Rectangle(Helper.OPadX, lblCommandLine.Bottom + Helper.IPadY, cbDevice.Right - Helper.OPadX, cbDevice.Height * 2)
            txtCommandLine.Multiline = True
            ' The preview is only output: it is rewritten from Arguments on every change.
            txtCommandLine.ReadOnly = True

            ' Handlers only fire on changes, so this call sets the first enabled state and preview
            ' before layout.
            Options_Changed(Me, EventArgs.Empty)
            ApplyLayout()
        End Sub

        ''' <summary>
        ''' The program the shortcut starts: this executable.
        ''' </summary>
        Friend ReadOnly Property Target() As String
            Get
                ' Location of the assembly holding this code, which the shortcut points at as both
                ' path and icon.
                Return Assembly.GetExecutingAssembly.Location
            End Get
        End Property

        ''' <summary>
        ''' The command line as MainForm_Shown reads it. A server address (/NETCLIENT) stands alone,
        ''' since MainForm then ignores every other option. Otherwise /DEVICE always comes first: it
        ''' also makes two arguments at least, as MainForm needs to read them as options.
        ''' </summary>
        Friend ReadOnly Property Arguments() As String
            Get
                ' Trimming makes a whitespace-only address count as empty.
                If txtNetClient.Text.Trim.Length > 0 Then Return "/NETCLIENT " & Quote(txtNetClient.Text.Trim)

                ' For example, TelviZa_4000 checked to connect on COM3 gives "/DEVICE TelviZa_4000
                ' /CONNECT /COMPORT COM3".
                Dim Result As String = "/DEVICE " & Quote(cbDevice.Text)
                ' Port and network address are written only with /CONNECT; text left in the
                ' disabled fields is dropped from the line.
                If chkConnect.Checked Then
                    Result &= " /CONNECT"
                    If cbComPort.Text.Trim.Length > 0 Then Result &= " /COMPORT " & Quote(cbComPort.Text.Trim)
                    If txtNetConnect.Text.Trim.Length > 0 Then Result &= " /NETCONNECT " & Quote(txtNetConnect.Text.Trim)
                End If
                ' /NETSERVER does not depend on /CONNECT.
                If txtNetServer.Text.Trim.Length > 0 Then Result &= " /NETSERVER " & Quote(txtNetServer.Text.Trim)
                Return Result
            End Get
        End Property

        Private Shared Function Quote(ByVal Value As String) As String
            ' Only values containing a space are wrapped, so "My Host" becomes "\"My Host\"" and
            ' COM3 stays bare.
            If Value.Contains(" ") Then Return """" & Value & """"
            Return Value
        End Function

        ''' <summary>
        ''' One handler for every input keeps the enabled state and the preview in step with
        ''' Arguments.
        ''' </summary>
        Private Sub Options_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cbDevice.SelectedIndexChanged, chkConnect.CheckedChanged,
            cbComPort.TextChanged, txtNetConnect.TextChanged, txtNetServer.TextChanged, txtNetClient.TextChanged
            ' Any non-blank server address switches every local option off, matching Arguments
            ' returning /NETCLIENT alone.
            Dim Local As Boolean = (txtNetClient.Text.Trim.Length = 0)
            cbDevice.Enabled = Local
            chkConnect.Enabled = Local
            ' The port and network fields are enabled only while connecting is checked, as
            ' Arguments writes them only then.
            cbComPort.Enabled = Local AndAlso chkConnect.Checked
            txtNetConnect.Enabled = Local AndAlso chkConnect.Checked
            txtNetServer.Enabled = Local
            txtCommandLine.Text = Arguments
        End Sub

        ''' <summary>
        ''' Asks where to save the shortcut; the dialog stays open when that is cancelled or fails.
        ''' </summary>
        Protected Overrides Function OnValidate() As Boolean
            Using Diag As New SaveFileDialog
                Diag.Filter = App.L.Item("ShortcutDialog.SaveFilter")
                Diag.InitialDirectory = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
                If txtNetClient.Text.Trim.Length > 0 Then
                    ' Colons are replaced because they cannot appear in Windows file names, so
                    ' "host:5000" gives "DMM Tool (host 5000).lnk".
                    Diag.FileName = "DMM Tool (" & txtNetClient.Text.Trim.Replace(":"c, " "c) & ").lnk"
                Else
                    ' For example, TelviZa_3440_BT4 is offered as "DMM Tool (TelviZa 3440
                    ' BT4).lnk".
                    Diag.FileName = "DMM Tool (" & cbDevice.Text.Replace("_"c, " "c) & ").lnk"
                End If
                If Diag.ShowDialog(Me) <> DialogResult.OK Then Return False

                Try
                    ' Arguments is read again here, so the file gets exactly the line shown in the
                    ' preview.
                    CreateShortcut(Target, Arguments, Diag.FileName)
                    Return True
                Catch ex As Exception
                    ' The localized text takes the exception message as its {0}.
                    MsgBox(String.Format(App.L.Item("ShortcutDialog.Failure"), ex.Message), MsgBoxStyle.Critical)
                    Return False
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Writes the shortcut through the shell's ShellLink COM object, as the installer does.
        ''' </summary>
        Private Shared Sub CreateShortcut(ByVal Executable As String, ByVal Arguments As String, ByVal Target As String)
            Dim ShellLinkClsid As New System.Guid("00021401-0000-0000-C000-000000000046")
            ' The CLSID is resolved to a COM type and instantiated, and the object is then used
            ' through NativeTypes' IShellLink.
            Dim ShellLinkType As Type = System.Type.GetTypeFromCLSID(ShellLinkClsid)
            Dim link As IShellLink = CType(System.Activator.CreateInstance(ShellLinkType), IShellLink)

            link.SetDescription("TelviZa DMM Tool")
            ' Icon index 0 of the executable itself.
            link.SetIconLocation(Executable, 0)
            link.SetPath(Executable)
            link.SetArguments(Arguments)
            ' Starting in the executable's folder makes relative paths resolve there and not in
            ' the shortcut's folder.
            link.SetWorkingDirectory(Path.GetDirectoryName(Executable))

            ' The same COM object, queried for IPersistFile, writes the .lnk file.
            Dim file As IPersistFile = CType(link, IPersistFile)
            file.Save(Target, True)
        End Sub
    End Class
End Namespace
