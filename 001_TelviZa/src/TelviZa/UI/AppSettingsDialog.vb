Imports System.Reflection

Namespace TelviZa.UI
    ''' <summary>
    ''' Edits the program settings kept in Settings. Nothing is written before OK.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class AppSettingsDialog : Inherits DialogBase
        ''' <summary>
        ''' Entry 0 of this list is the ask-at-start entry and each later entry is a model name;
        ''' OnOk relies on that order when it maps the selection to Settings.DefaultDevice.
        ''' </summary>
        Private lblDevice As New Label, cbDevice As New ComboBox
        Private chkUpdateCheck As New CheckBox
        ''' <summary>
        ''' The path box stays editable, so a typed path and one chosen with the browse button are
        ''' both written unchanged on OK.
        ''' </summary>
        Private lblAutoSavePath As New Label, txtAutoSavePath As New TextBox
        Private WithEvents btnAutoSavePath As New Button
        Private lblAutoSaveInterval As New Label, nudAutoSaveInterval As New NumericUpDown
        Private lblPauseKey As New Label
        ''' <summary>
        ''' Both hotkey boxes are declared WithEvents so one KeyDown handler can serve them.
        ''' </summary>
        Private WithEvents txtPauseKey As New TextBox
        Private lblTriggerKey As New Label
        Private WithEvents txtTriggerKey As New TextBox

        ' The keys are held here while the dialog is open and written to Settings only on OK.
        Private PauseKey, PauseModifier, TriggerKey, TriggerModifier As Keys

        Friend Sub New()
            Image = Helper.GetImage("Settings_128.png")
            Text = App.L.Item("AppSettingsDialog.Title")
            Help = App.L.Item("AppSettingsDialog.Message")
            Controls.AddRange(New Control() {lblDevice, cbDevice, chkUpdateCheck, lblAutoSavePath, txtAutoSavePath, btnAutoSavePath,
                                             lblAutoSaveInterval, nudAutoSaveInterval, lblPauseKey, txtPauseKey, lblTriggerKey, txtTriggerKey})

            With lblDevice
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.DefaultDevice")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With
            ' Every row is placed below the previous row's Bottom, so the rows must be built in
            ' this order. Each label sits 2 pixels lower than its box to line up with the box's
            ' text.
            cbDevice.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
            cbDevice.DropDownStyle = ComboBoxStyle.DropDownList
            ' The first entry is empty: without a default device the program asks at its start.
            cbDevice.Items.Add(App.L.Item("AppSettingsDialog.AskForDevice"))
            ' Every model class, with spaces instead of underscores as
            ' Settings.DefaultDevice holds them.
            Dim Models As New List(Of String)
            For Each T As Type In Assembly.GetExecutingAssembly.GetTypes
                ' IsSubclassOf skips Device itself and IsAbstract skips any other MustInherit
                ' class, so only classes that can be built are offered, e.g. class TelviZa_2025
                ' shows as "TelviZa 2025".
                If T.IsSubclassOf(GetType(Devices.Device)) AndAlso Not T.IsAbstract Then Models.Add(T.Name.Replace("_"c, " "c))
            Next
            ' Only the model names are sorted, so the ask entry added earlier keeps index 0.
            Models.Sort()
            cbDevice.Items.AddRange(Models.ToArray)

            With chkUpdateCheck
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.UpdateCheck")
                .Location = New Point(cbDevice.Left, cbDevice.Bottom + Helper.IPadY)
            End With

            With lblAutoSavePath
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.AutoSavePath")
                .Location = New Point(Helper.OPadX, chkUpdateCheck.Bottom + Helper.IPadY + 2)
            End With
            ' The path box is 30 scaled pixels narrower than the combo box, and the button fills
            ' that gap less half an IPadX, so its right edge lines up with cbDevice.Right.
            txtAutoSavePath.Bounds = New Rectangle(cbDevice.Left, chkUpdateCheck.Bottom + Helper.IPadY, cbDevice.Width - CInt(30 * Helper.MulX), cbDevice.Height)
            btnAutoSavePath.Bounds = New Rectangle(txtAutoSavePath.Right + Helper.IPadX \ 2, txtAutoSavePath.Top, cbDevice.Right - txtAutoSavePath.Right - Helper.IPadX \ 2, txtAutoSavePath.Height)
            btnAutoSavePath.Text = "..."
            btnAutoSavePath.UseVisualStyleBackColor = True

            With lblAutoSaveInterval
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.AutoSaveInterval")
                .Location = New Point(Helper.OPadX, txtAutoSavePath.Bottom + Helper.IPadY + 2)
            End With
            ' Shown in seconds; Settings.AutoSaveInterval holds milliseconds.
            nudAutoSaveInterval.Bounds = New Rectangle(cbDevice.Left, txtAutoSavePath.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)
            nudAutoSaveInterval.DecimalPlaces = 0
            nudAutoSaveInterval.Minimum = 1
            ' The cap keeps the product in OnOk inside Integer: 2147483 seconds times 1000 is
            ' 2147483000, below Integer.MaxValue.
            nudAutoSaveInterval.Maximum = Integer.MaxValue \ 1000

            With lblPauseKey
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.PauseKey")
                .Location = New Point(Helper.OPadX, nudAutoSaveInterval.Bottom + Helper.IPadY + 2)
            End With
            txtPauseKey.Bounds = New Rectangle(cbDevice.Left, nudAutoSaveInterval.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)
            ' A read-only box keeps typed characters out, so keys arrive only through
            ' txtKey_KeyDown. The Window back colour keeps it from looking disabled.
            txtPauseKey.ReadOnly = True
            txtPauseKey.BackColor = SystemColors.Window

            With lblTriggerKey
                .AutoSize = True
                .Text = App.L.Item("AppSettingsDialog.TriggerKey")
                .Location = New Point(Helper.OPadX, txtPauseKey.Bottom + Helper.IPadY + 2)
            End With
            txtTriggerKey.Bounds = New Rectangle(cbDevice.Left, txtPauseKey.Bottom + Helper.IPadY, cbDevice.Width, cbDevice.Height)
            txtTriggerKey.ReadOnly = True
            txtTriggerKey.BackColor = SystemColors.Window

            ' The current settings.
            cbDevice.SelectedIndex = Math.Max(0, cbDevice.Items.IndexOf(Settings.DefaultDevice))
            chkUpdateCheck.Checked = (Settings.UpdateCheck = TriState.True)
            txtAutoSavePath.Text = Settings.AutoSavePath
            ' Setting Value outside Minimum..Maximum would throw, so the stored milliseconds are
            ' clamped, e.g. 500 ms gives 500 \ 1000 = 0, raised to 1 second.
            nudAutoSaveInterval.Value = Math.Max(nudAutoSaveInterval.Minimum, Math.Min(nudAutoSaveInterval.Maximum, Settings.AutoSaveInterval \ 1000))
            PauseModifier = Settings.PauseModifier
            PauseKey = Settings.PauseKey
            TriggerModifier = Settings.TriggerModifier
            TriggerKey = Settings.TriggerKey
            txtPauseKey.Text = KeyText(PauseModifier, PauseKey)
            txtTriggerKey.Text = KeyText(TriggerModifier, TriggerKey)

            ApplyLayout()
        End Sub

        ''' <summary>
        ''' A hotkey as the user reads it, e.g. "Ctrl+P"; None for no key.
        ''' </summary>
        Private Shared Function KeyText(ByVal Modifier As Keys, ByVal Key As Keys) As String
            Return New KeysConverter().ConvertToString(Modifier Or Key)
        End Function

        Private Sub btnAutoSavePath_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAutoSavePath.Click
            Using Diag As New FolderBrowserDialog
                Diag.SelectedPath = txtAutoSavePath.Text
                ' The browser starts at the current text, and the text changes only when the user
                ' confirms with OK.
                If Diag.ShowDialog(Me) = DialogResult.OK Then txtAutoSavePath.Text = Diag.SelectedPath
            End Using
        End Sub

        ''' <summary>
        ''' The hotkey boxes take the next key pressed in them, with its modifiers. Modifier keys
        ''' alone are not taken; Enter and Escape stay with the dialog's buttons.
        ''' </summary>
        Private Sub txtKey_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtPauseKey.KeyDown, txtTriggerKey.KeyDown
            Select Case e.KeyCode
                ' Returning here leaves these keys to normal processing: Tab still moves focus,
                ' and Keys.Menu is Alt pressed alone.
                Case Keys.ShiftKey, Keys.ControlKey, Keys.Menu, Keys.LWin, Keys.RWin, Keys.Enter, Keys.Escape, Keys.Tab
                    Return
            End Select

            ' Only these two boxes are wired to this handler, so any sender that is not the pause
            ' box is the trigger box.
            If sender Is txtPauseKey Then
                PauseModifier = e.Modifiers
                PauseKey = e.KeyCode
                txtPauseKey.Text = KeyText(PauseModifier, PauseKey)
            Else
                TriggerModifier = e.Modifiers
                TriggerKey = e.KeyCode
                txtTriggerKey.Text = KeyText(TriggerModifier, TriggerKey)
            End If
            ' Suppressing the key press stops a character from reaching the box, so its text stays
            ' what KeyText produced.
            e.SuppressKeyPress = True
        End Sub

        Protected Overrides Sub OnOk()
            ' An index of 0 (the ask entry) or -1 (no selection) both store an empty name.
            If cbDevice.SelectedIndex <= 0 Then
                Settings.DefaultDevice = String.Empty
            Else
                Settings.DefaultDevice = cbDevice.SelectedItem.ToString
            End If
            If chkUpdateCheck.Checked Then
                Settings.UpdateCheck = TriState.True
            Else
                Settings.UpdateCheck = TriState.False
            End If
            Settings.AutoSavePath = txtAutoSavePath.Text
            ' Seconds go back to milliseconds, e.g. 30 becomes 30000.
            Settings.AutoSaveInterval = CInt(nudAutoSaveInterval.Value) * 1000
            ' The hotkeys reach Settings only here, so closing without OK drops any keys captured
            ' in the boxes.
            Settings.PauseModifier = PauseModifier
            Settings.PauseKey = PauseKey
            Settings.TriggerModifier = TriggerModifier
            Settings.TriggerKey = TriggerKey
        End Sub
    End Class
End Namespace
