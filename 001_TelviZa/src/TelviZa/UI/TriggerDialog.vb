' Dialog for editing a Trigger: a drop-down of localized condition names, a numeric threshold and
' a label showing the current reading. Index 0 stands for no trigger and disables the threshold
' box. Indexes 1 to 4 map to the four TriggerCondition values in both directions, so the line
' order of the translated list must match that mapping.
Imports TelviZa.Core

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class TriggerDialog
    Inherits DialogBase

    Friend Sub New()
        Image = Helper.GetImage("Auto_128.png")
        Text = App.L("TriggerDialogs.TriggerTitle")
        Help = App.L("TriggerDialogs.TriggerMessage")

        Controls.AddRange(New Control() {lblValue, cbType, nudValue, lblCurrentText, lblCurrent})

        lblValue.AutoSize = True
        lblValue.Text = App.L("TriggerDialogs.Value")
        lblValue.Location = New Point(Helper.OPadX, Helper.OPadY + 2)
        cbType.Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
        cbType.DropDownStyle = ComboBoxStyle.DropDownList
        ' Splitting on both CR and LF with RemoveEmptyEntries turns a CRLF-separated translation
        ' into one item per line. The list needs at least one item, because index 0 is selected
        ' next.
        cbType.Items.AddRange(App.L("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        ' Changing the index from -1 to 0 raises SelectedIndexChanged, so the value box starts
        ' disabled.
        cbType.SelectedIndex = 0

        nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + Helper.IPadY, cbType.Width, cbType.Height)
        nudValue.DecimalPlaces = 6
        nudValue.TextAlign = HorizontalAlignment.Right
        ' The box accepts the full Decimal range with six decimal places, so the setter can load
        ' any converted unit value.
        nudValue.Minimum = Decimal.MinValue
        nudValue.Maximum = Decimal.MaxValue

        lblCurrentText.AutoSize = True
        lblCurrentText.Text = App.L("TriggerDialogs.Current")
        lblCurrentText.Location = New Point(Helper.OPadX, nudValue.Bottom + Helper.IPadY)
        lblCurrent.AutoSize = True
        lblCurrent.Text = App.L("TriggerDialogs.Unknown")
        lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + Helper.IPadY)

        ApplyLayout()
    End Sub

    Private Sub cbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbType.SelectedIndexChanged
        nudValue.Enabled = cbType.SelectedIndex > 0
    End Sub

    ''' <summary>
    ''' The reading text is shown exactly as the base class passes it.
    ''' </summary>
    Protected Overrides Sub OnNewValue(ByVal ValueText As String)
        lblCurrent.Text = ValueText
    End Sub

    Friend Property Trigger() As Trigger
        Get
            Dim tg As New Trigger()
            ' The value is filled in before the switch; for index 0 the object is dropped and
            ' Nothing is returned. An index above 4, for example from a translation with extra
            ' lines, throws.
            tg.UnitValue = nudValue.Value

            Select Case cbType.SelectedIndex
                Case 0
                    tg = Nothing
                Case 1
                    tg.Condition = TriggerCondition.SameOrHigherAlways
                Case 2
                    tg.Condition = TriggerCondition.SameOrHigherRising
                Case 3
                    tg.Condition = TriggerCondition.LowerAlways
                Case 4
                    tg.Condition = TriggerCondition.LowerFalling
                Case Else
                    Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
            End Select

            Return tg
        End Get
        Set(ByVal value As Trigger)
            ' Nothing resets the dialog to no trigger with a zero value.
            If value Is Nothing Then
                nudValue.Value = 0
                cbType.SelectedIndex = 0
                Exit Property
            End If

            nudValue.Value = CDec(value.UnitValue)
            ' A condition outside these four leaves the previous selection unchanged.
            Select Case value.Condition
                Case TriggerCondition.SameOrHigherAlways
                    cbType.SelectedIndex = 1
                Case TriggerCondition.SameOrHigherRising
                    cbType.SelectedIndex = 2
                Case TriggerCondition.LowerAlways
                    cbType.SelectedIndex = 3
                Case TriggerCondition.LowerFalling
                    cbType.SelectedIndex = 4
            End Select
        End Set
    End Property

End Class
End Namespace
