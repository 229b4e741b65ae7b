' Lists every device model the assembly defines, grouped by kind, and shows a picture, a
' driver-install button and a manual button for the chosen model. Types are found by reflection
' and built with an empty byte array. A row's text is the type name with underscores shown as
' spaces. The same text is turned back into the type name, the image resource name and the link
' key. Each selection change rebuilds the picture and button states from a fresh Device instance,
' and the Device property gives the caller a new instance of the selected type.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Reflection
Imports System.IO

Namespace TelviZa.UI
	<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class DeviceDialog
    Inherits DialogBase

    Private WithEvents lvSelector As New ListView
    Private WithEvents pbImage As New PictureBox
    Private WithEvents btnInstallDriver As New Button
    Private WithEvents btnManual As New Button
    ''' <summary>
    ''' Shows the details-link hint over the picture.
    ''' </summary>
    Private ToolTip As New System.Windows.Forms.ToolTip

    Friend Sub New()
        Image = GetImage("Select_128.png")
        Text = L.Item("DeviceDialog.Title")
        Help = L.Item("DeviceDialog.Message")

        Controls.AddRange(New Control() {lvSelector, pbImage, btnInstallDriver, btnManual})

        lvSelector.Bounds = New Rectangle(OPadX, OPadY, CInt(200 * MulX), CInt(200 * MulY))
        ' With the header hidden, this single column holds the row text.
        lvSelector.Columns.Add("dummy", lvSelector.ClientSize.Width - 25)
        lvSelector.Groups.Add("HandDMM", L.Item("DeviceDialog.HandDMM"))
        lvSelector.Groups.Add("TableDMM", L.Item("DeviceDialog.TableDMM"))
        lvSelector.HeaderStyle = ColumnHeaderStyle.None
        lvSelector.HideSelection = False
        lvSelector.MultiSelect = False
        ' Because of ascending sorting, index 0 below is the alphabetically first model, not the
        ' first type found.
        lvSelector.Sorting = SortOrder.Ascending
        lvSelector.View = View.Details
        lvSelector.ShowItemToolTips = True

        pbImage.BorderStyle = BorderStyle.FixedSingle
        pbImage.Bounds = New Rectangle(lvSelector.Right + IPadX, OPadY, CInt(130 * MulX), lvSelector.Height)
        pbImage.SizeMode = PictureBoxSizeMode.Zoom

        ' Until a model is selected, the buttons name the application's current device model.
        btnInstallDriver.Text = String.Format(L.Item("DeviceDialog.InstallDriver"), App.Device.Model)
        btnInstallDriver.Bounds = New Rectangle(OPadX, pbImage.Bottom + IPadY, pbImage.Right - OPadX, CInt(21 * MulY))
        btnInstallDriver.Enabled = False
        btnInstallDriver.BackColor = SystemColors.ButtonFace
        btnInstallDriver.UseVisualStyleBackColor = True

        btnManual.Text = String.Format(L.Item("DeviceDialog.Manual"), App.Device.Model)
        btnManual.Bounds = New Rectangle(OPadX, btnInstallDriver.Bottom + IPadY, pbImage.Right - OPadX, CInt(21 * MulY))
        btnManual.Enabled = False
        btnManual.BackColor = SystemColors.ButtonFace
        btnManual.UseVisualStyleBackColor = True

        ' Every type derived from Device is listed. Each needs a public constructor taking
        ' Byte(). An empty array is passed only to read Type, Chipset and Connection.
        For Each T As Type In Assembly.GetExecutingAssembly.GetTypes
            If Not T.IsSubclassOf(GetType(Devices.Device)) Then Continue For

            Dim Constructor As ConstructorInfo = T.GetConstructor(BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance, _
                                                            Nothing, CallingConventions.Any, New Type() {GetType(Byte())}, Nothing)
            Dim Frame As Devices.Device = Constructor.Invoke(New Object() {New Byte() {}})

            Select Case Frame.Type
                Case Devices.DeviceType.Unknown
                    ' Unknown devices get no group, so they appear outside the named groups.
                    lvSelector.Items.Add(T.Name.Replace("_"c, " "c))

                Case Else
                    Dim Item As ListViewItem = lvSelector.Items.Add(T.Name.Replace("_"c, " "c))
                    ' The group is looked up by the enum member's name, which must equal one of
                    ' the keys HandDMM or TableDMM added above.
                    Item.Group = lvSelector.Groups(Frame.Type.ToString)
                    Item.ToolTipText = String.Format(ICul, L.Item("DeviceDialog.DeviceInfo"), Frame.Chipset, GetLocalizedConnection(Frame.Connection))

            End Select
        Next

        ' Selecting the first row raises SelectedIndexChanged, which loads its picture and sets
        ' the buttons before the dialog shows.
        lvSelector.SelectedIndices.Add(0)

        ApplyLayout()
    End Sub


    Private Sub lvSelector_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lvSelector.SelectedIndexChanged
        ' OK stays enabled only while a row is selected, because the Device getter reads the first
        ' selected item.
        OkEnabled = lvSelector.SelectedIndices.Count > 0

        If pbImage.Image IsNot Nothing Then
            ' The old bitmap is disposed before it is replaced, even when the selection is only
            ' being cleared.
            pbImage.Image.Dispose()
            pbImage.Image = Nothing
        End If

        If lvSelector.SelectedIndices.Count <> 1 Then Return

        Dim Name As String = lvSelector.SelectedItems(0).Text
        ' For a row "Foo Bar", the resource looked up is DMM.Foo_Bar.jpg.
        Dim ImageId As String = "DMM." + Name.Replace(" "c, "_"c) + ".jpg"
        Dim Bitmap As Bitmap = Nothing

        Try
            Using S As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(ImageId)
                ' A missing resource gives a Nothing stream, and FromStream then throws into the
                ' Catch. Copying into a new Bitmap lets the stream close while the picture stays
                ' usable.
                Bitmap = New Bitmap(Drawing.Image.FromStream(S))
                pbImage.SizeMode = PictureBoxSizeMode.StretchImage
            End Using

        Catch
            'Fail silently

        End Try

        If Bitmap Is Nothing Then
            Using S As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.FallbackImage.png")
                Bitmap = New Bitmap(Drawing.Image.FromStream(S))
            End Using

            ' The fallback picture is centered at its own size rather than stretched like a device
            ' photo.
            pbImage.SizeMode = PictureBoxSizeMode.CenterImage
        End If

        pbImage.Image = Bitmap

        btnInstallDriver.Enabled = False

        ' Device builds a new instance of the selected type, and Driver and Model are read only
        ' after ApplyInfo has run on it.
        Dim D As Devices.Device = Device
        D.ApplyInfo()

        If D.Driver IsNot Nothing Then
            ' Driver is a path relative to the working directory and may name a folder or a file;
            ' either one enables the button.
            If Directory.Exists(Path.Combine(Environment.CurrentDirectory, D.Driver)) Then btnInstallDriver.Enabled = True
            If File.Exists(Path.Combine(Environment.CurrentDirectory, D.Driver)) Then btnInstallDriver.Enabled = True

            btnInstallDriver.Text = String.Format(L.Item("DeviceDialog.InstallDriver"), D.Model)

        Else
            btnInstallDriver.Text = String.Format(L.Item("DeviceDialog.InstallNoDriver"), D.Model)

        End If

        btnManual.Enabled = True

        If Not Directory.Exists(Path.Combine(Environment.CurrentDirectory, "Manual")) Then btnManual.Enabled = False
        ' The manual must be Manual\<TypeName>.pdf under the working directory, for example
        ' Manual\Foo_Bar.pdf for the row "Foo Bar".
        If Not File.Exists(Path.Combine(Path.Combine(Environment.CurrentDirectory, "Manual"), Device.GetType.Name + ".pdf")) Then btnManual.Enabled = False

        If btnManual.Enabled Then
            btnManual.Text = String.Format(L.Item("DeviceDialog.Manual"), D.Model)
        Else
            btnManual.Text = String.Format(L.Item("DeviceDialog.NoManual"), D.Model)
        End If
    End Sub


    Private Sub pbImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles pbImage.Click
        If lvSelector.SelectedItems.Count <> 1 Then Return

        ' The link comes from the translation under Links.<TypeName>; a model without one does
        ' nothing on click.
        Dim Link As String = L.Item("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))
        If String.IsNullOrEmpty(Link) Then Return

        System.Diagnostics.Process.Start(Link)
    End Sub


    Private Sub pbImage_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles pbImage.MouseEnter
        Dim Link As String = String.Empty
        If lvSelector.SelectedItems.Count = 1 Then Link = L.Item("Links." & lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c))

        ' The hand cursor and the hint appear only when a link exists, matching what a click would
        ' do.
        If String.IsNullOrEmpty(Link) Then
            pbImage.Cursor = Cursors.Default
            ToolTip.SetToolTip(pbImage, String.Empty)

        Else
            pbImage.Cursor = Cursors.Hand
            ToolTip.SetToolTip(pbImage, L.Item("DeviceDialog.DetailsLink"))

        End If
    End Sub


    Private Sub btnInstallDriver_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInstallDriver.Click
        Dim D As Devices.Device = Device
        D.ApplyInfo()

        ' The button is enabled only if this path existed when the row was selected, and a failed
        ' start is ignored.
        Dim Driver As String = Path.Combine(Environment.CurrentDirectory, D.Driver)

        Try
            Process.Start(Driver)

        Catch
            'Ignore silently
        End Try
    End Sub


    Private Sub btnManual_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnManual.Click
        Dim Manual As String = Path.Combine(Path.Combine(Environment.CurrentDirectory, "Manual"), Device.GetType.Name + ".pdf")

        Try
            ' Opens the PDF with the program the shell associates with it; any failure is ignored.
            Process.Start(Manual)

        Catch
            'Ignore silently
        End Try
    End Sub


    Private Function GetLocalizedConnection(ByVal Connection As Devices.ConnectionType) As String
        Dim S As String = String.Empty

        ' Each flag bit that is set adds its localized name and a trailing separator. UsbHid plus
        ' Serial gives their two names joined by ", ".
        If Connection And Devices.ConnectionType.UsbHid Then S += L.Item("ConnectionType.UsbHid") + ", "
        If Connection And Devices.ConnectionType.Serial Then S += L.Item("ConnectionType.Serial") + ", "
        If Connection And Devices.ConnectionType.UdpNetwork Then S += L.Item("ConnectionType.UdpNetwork") + ", "

        ' When no known bit is set, the enum's own text is used, so the Substring below always has
        ' two characters to drop.
        If String.IsNullOrEmpty(S) Then S = Connection.ToString + ", "

        Return S.Substring(0, S.Length - 2)
    End Function

    Friend Property Device() As Devices.Device
        Get
            ' Needs a selected row. The row text is mapped back to a type under App.NS &
            ' ".Devices." and built with an empty byte array, as in the listing.
            Return CType(Assembly.GetExecutingAssembly.GetType(App.NS & ".Devices." + lvSelector.SelectedItems(0).Text.Replace(" "c, "_"c)) _
               .GetConstructor(BindingFlags.CreateInstance Or BindingFlags.Public Or BindingFlags.Instance, Nothing, _
                          CallingConventions.Any, New Type() {GetType(Byte())}, Nothing) _
               .Invoke(New Object() {New Byte() {}}), _
             Devices.Device)
        End Get
        Set(ByVal value As Devices.Device)
            ' The row is chosen by comparing its text with value.Model. If none matches, the list
            ' is left with no selection and OK is disabled.
            lvSelector.SelectedIndices.Clear()

            For Index As Integer = 0 To lvSelector.Items.Count - 1
                If lvSelector.Items(Index).Text = value.Model Then
                    lvSelector.SelectedIndices.Add(Index)
                    Exit Property
                End If
            Next
        End Set
    End Property
End Class
End Namespace
