' Lets the user pick an alert condition and a threshold for a measured value, and shows the latest
' reading beside them. The Trigger property maps the condition combo's index both ways onto
' Core.TriggerCondition, and index 0 means no alert. The value box is enabled only while a real
' condition is chosen. OnNewValue overrides a base hook and puts each text it receives into the
' current-reading label.
Imports System.Windows.Forms

Namespace TelviZa.UI
	<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class AlertDialog
    Inherits DialogBase

    Private lblValue As New Label
    Private nudValue As New NumericUpDown
    Private lblCurrentText As New Label
    Private lblCurrent As New Label
    Private WithEvents cbType As New ComboBox

    Friend Sub New()
        Image = GetImage("Alarm_128.png")
        Text = L.Item("TriggerDialogs.AlertTitle")
        Help = L.Item("TriggerDialogs.AlertMessage")

        Controls.AddRange(New Control() { _
            lblValue, cbType, nudValue, _
            lblCurrentText, lblCurrent})

        lblValue.AutoSize = True
        lblValue.Text = L.Item("TriggerDialogs.Value")
        lblValue.Location = New Point(OPadX, OPadY + 2)

        cbType.Bounds = New Rectangle(CInt(140 * MulX), OPadY, CInt(210 * MulX), CInt(21 * MulY))
        cbType.DropDownStyle = ComboBoxStyle.DropDownList
        ' Each line of the translated text becomes one item, and their order must match the
        ' indices Trigger uses: 0 for no alert, then the four conditions. CR and LF both split, so
        ' the empty entry between them in a CRLF pair is dropped.
        cbType.Items.AddRange(L.Item("TriggerDialogs.TriggerValues").Split(Environment.NewLine.ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        ' This raises SelectedIndexChanged, so the value box starts disabled.
        cbType.SelectedIndex = 0

        nudValue.Bounds = New Rectangle(cbType.Left, cbType.Bottom + IPadY, cbType.Width, cbType.Height)
        nudValue.DecimalPlaces = 6
        nudValue.TextAlign = HorizontalAlignment.Right
        ' The full Decimal range puts no practical limit on the box, and six decimal places keep
        ' thresholds as small as 0.000001.
        nudValue.Minimum = Decimal.MinValue
        nudValue.Maximum = Decimal.MaxValue

        lblCurrentText.AutoSize = True
        lblCurrentText.Text = L.Item("TriggerDialogs.Current")
        lblCurrentText.Location = New Point(OPadX, nudValue.Bottom + IPadY)
        lblCurrent.AutoSize = True
        lblCurrent.Text = L.Item("TriggerDialogs.Unknown")
        lblCurrent.Location = New Point(cbType.Left, nudValue.Bottom + IPadY)

        ApplyLayout()
    End Sub


    Private Sub cbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbType.SelectedIndexChanged
        nudValue.Enabled = cbType.SelectedIndex > 0
    End Sub


    Protected Overrides Sub OnNewValue(ByVal ValueText As String)
        lblCurrent.Text = ValueText
    End Sub


    Friend Property Trigger() As Core.Trigger
        Get
            Dim t As New Core.Trigger

            ' UnitValue is set before the Select, so every trigger returned carries the box's
            ' value.
            t.UnitValue = nudValue.Value

            ' Index 0 returns Nothing, meaning no alert. An index above 4 can only come from a
            ' translation that supplies extra lines, and it throws.
            Select Case cbType.SelectedIndex
                Case 0
                    t = Nothing
                Case 1
                    t.Condition = Core.TriggerCondition.SameOrHigherAlways
                Case 2
                    t.Condition = Core.TriggerCondition.SameOrHigherRising
                Case 3
                    t.Condition = Core.TriggerCondition.LowerAlways
                Case 4
                    t.Condition = Core.TriggerCondition.LowerFalling
                Case Else
                    Throw New InvalidProgramException("DaFuq?! Invalid type selected. Maybe invalid translation file.")
            End Select

            Return t
        End Get
        Set(ByVal value As Core.Trigger)
            If value Is Nothing Then
                nudValue.Value = Decimal.Zero
                cbType.SelectedIndex = 0
                Return
            End If

            nudValue.Value = value.UnitValue

            ' A condition outside these four applies the value but leaves the combo on its earlier
            ' selection.
            Select Case value.Condition
                Case Core.TriggerCondition.SameOrHigherAlways
                    cbType.SelectedIndex = 1
                Case Core.TriggerCondition.SameOrHigherRising
                    cbType.SelectedIndex = 2
                Case Core.TriggerCondition.LowerAlways
                    cbType.SelectedIndex = 3
                Case Core.TriggerCondition.LowerFalling
                    cbType.SelectedIndex = 4
            End Select
        End Set
    End Property

End Class
End Namespace
