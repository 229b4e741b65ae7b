' First wizard page, where the user picks the UI language from the languages App.L offers.
' Choosing one sets App.L.Language at once and reloads every text on the page through SetText.
Namespace DMM.UI
Friend Class WelcomeDialog

    Friend Sub New()

        lblLanguageHead = New Label
        lblLanguage = New Label
        cboLanguage = New ComboBox

        ' Initialisiere Eigenschaften
        Image = Helper.GetImage("Setup.png")
        Text = String.Format(App.L("Welcome.Title"), "TelviZa DMM Tool")
        Help = App.L("Welcome.Message")
        CancelEnabled = False
        Controls.AddRange(New Control() {lblLanguageHead, lblLanguage, cboLanguage})
        lblLanguageHead.AutoSize = True
        lblLanguageHead.Location = New Point(Helper.OPadX, Helper.OPadY)
        lblLanguage.AutoSize = True
        lblLanguage.Location = New Point(Helper.OPadX, lblLanguageHead.Bottom + Helper.IPadY)
        cboLanguage.Location = New Point(110 * Helper.MulX, lblLanguage.Top)
        cboLanguage.Width = 210 * Helper.MulX
        cboLanguage.DropDownStyle = ComboBoxStyle.DropDownList

        Dim ItemText As String
        For Each Language In App.L.Languages
            ' An empty language entry is listed and compared as en.
            If Language = "" Then Language = "en"
            ItemText = String.Concat(Language, " (", Globalization.CultureInfo.GetCultureInfo(Language).DisplayName, ")")
            cboLanguage.Items.Add(ItemText)
            ' Setting SelectedIndex here already raises SelectedIndexChanged, which switches the
            ' language and calls SetText before the constructor's own call to SetText.
            If App.L.Language = Language Then cboLanguage.SelectedIndex = cboLanguage.Items.Count - 1
        Next
        ' With no match, the first entry is chosen; through the same handler, that also switches
        ' App.L to its language.
        If cboLanguage.SelectedIndex = -1 Then cboLanguage.SelectedIndex = 0

        ' Erstelle Text
        SetText()

    End Sub

    Private Sub SetText()

        Me.Text = String.Format(App.L("Welcome.Title"), "TelviZa DMM Tool")
        Me.Help = String.Format(App.L("Welcome.Message"), "TelviZa DMM Tool")
        Me.CancelText = App.L("Generic.Back")
        Me.OkText = App.L("Generic.Next")
        Me.lblLanguageHead.Text = App.L("Welcome.LanguageHead")
        Me.lblLanguage.Text = App.L("Welcome.Language")
        ' The controls are repositioned after the text changes because the AutoSize labels can
        ' change height; the combo box stays level with the top of lblLanguage.
        lblLanguageHead.Location = New Point(Helper.OPadX, Helper.OPadY)
        lblLanguage.Location = New Point(Helper.OPadX, lblLanguageHead.Bottom + Helper.OPadY)
        cboLanguage.Location = New Point(110 * Helper.MulX, lblLanguage.Top)

        ApplyLayout()

    End Sub

    Private Sub cboLanguage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboLanguage.SelectedIndexChanged

        ' Items read as "de (Deutsch)", so the first two characters give the code back; this
        ' relies on two-letter language codes.
        Dim SelectedLanguage As String = DirectCast(cboLanguage.SelectedItem, String).Substring(0, 2)
        App.L.Language = SelectedLanguage
        SetText()

    End Sub

End Class
End Namespace
