' A dialog that takes a minimum and a maximum value plus an invert flag, and shows the latest
' reading in a label. The two NumericUpDown boxes constrain each other through their ValueChanged
' handlers, so the minimum cannot rise above the maximum. MinValue and MaxValue expose the pair as
' Doubles and report 0 for both when the range is empty. The OnNewValue override writes whatever
' text it receives into the current-value label.
Namespace TelviZa.UI

    ''' <summary>
    ''' Generic dialog to input a Range for lines.
    ''' </summary>
    ''' 
    <System.Runtime.InteropServices.ComVisible(False)> _
    Friend NotInheritable Class RangeDialog : Inherits DialogBase

        Private lblMaxValue As New Label
        Private WithEvents nudMaxValue As New NumericUpDown
        Private lblMinValue As New Label
        Private WithEvents nudMinValue As New NumericUpDown
        Private chkInvert As New CheckBox
        Private lblCurrentText As New Label
        Private lblCurrent As New Label

        Friend Sub New()
            Image = Helper.GetImage("Range_128.png")
            Text = App.L.Item("TriggerDialogs.RangeTitle")
            Help = App.L.Item("TriggerDialogs.RangeMessage")
            Controls.AddRange(New Control() {lblMaxValue, nudMaxValue, lblMinValue, nudMinValue, chkInvert, lblCurrentText, lblCurrent})

            With lblMaxValue
                .AutoSize = True
                .Text = App.L.Item("TriggerDialogs.ValueMax")
                .Location = New Point(Helper.OPadX, Helper.OPadY + 2)
            End With
            With nudMaxValue
                .Bounds = New Rectangle(CInt(140 * Helper.MulX), Helper.OPadY, CInt(210 * Helper.MulX), CInt(21 * Helper.MulY))
                .DecimalPlaces = 6
                .TextAlign = HorizontalAlignment.Right
                ' Both boxes start with the full Decimal range and six shown decimals, so there is
                ' no limit until a value changes and the handlers narrow it.
                .Minimum = Decimal.MinValue
                .Maximum = Decimal.MaxValue
            End With
            With lblMinValue
                .AutoSize = True
                .Text = App.L.Item("TriggerDialogs.ValueMin")
                .Location = New Point(Helper.OPadX, nudMaxValue.Bottom + Helper.IPadY + 2)
            End With
            With nudMinValue
                .Bounds = New Rectangle(nudMaxValue.Left, nudMaxValue.Bottom + Helper.IPadY, nudMaxValue.Width, nudMaxValue.Height)
                .DecimalPlaces = 6
                .TextAlign = HorizontalAlignment.Right
                .Minimum = Decimal.MinValue
                .Maximum = Decimal.MaxValue
            End With
            With chkInvert
                .AutoSize = True
                .Text = App.L.Item("TriggerDialogs.RangeInvert")
                .Location = New Point(nudMaxValue.Left, nudMinValue.Bottom + Helper.IPadY)
            End With
            With lblCurrentText
                .AutoSize = True
                .Text = App.L.Item("TriggerDialogs.Current")
                .Location = New Point(Helper.OPadX, chkInvert.Bottom + Helper.IPadY)
            End With
            With lblCurrent
                .AutoSize = True
                .Text = App.L.Item("TriggerDialogs.Unknown")
                .Location = New Point(nudMaxValue.Left, chkInvert.Bottom + Helper.IPadY)
            End With

            ApplyLayout()
        End Sub

        Private Sub nudMaxValue_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudMaxValue.ValueChanged
            ' Raising the maximum lifts the minimum's ceiling. Lowering it below the current
            ' minimum makes NumericUpDown clamp the minimum down: with min 5, setting max to 3
            ' turns min into 3, which fires the other handler and sets max.Minimum to 3.
            nudMinValue.Maximum = nudMaxValue.Value
        End Sub

        Private Sub nudMinValue_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles nudMinValue.ValueChanged
            ' This mirrors the handler above: the minimum becomes the floor for the maximum box.
            nudMaxValue.Minimum = nudMinValue.Value
        End Sub

        Protected Overrides Sub OnNewValue(ByVal ValueText As String)
            lblCurrent.Text = ValueText
        End Sub

        Friend Property MinValue() As Double
            Get
                ' The test is strict, so equal bounds such as 2 and 2 make both getters return 0.
                If nudMaxValue.Value > nudMinValue.Value Then
                    Return nudMinValue.Value
                Else
                    Return 0.0R
                End If
            End Get
            Set(ByVal value As Double)
                ' CDec throws OverflowException for a Double outside the Decimal range. Once the
                ' boxes are linked, a value beyond the other box's current bound throws
                ' ArgumentOutOfRangeException, so set the bound that widens the range first.
                nudMinValue.Value = CDec(value)
            End Set
        End Property

        Friend Property MaxValue() As Double
            Get
                ' This uses the same emptiness test as MinValue, so the two getters always agree
                ' on returning 0.
                If nudMaxValue.Value > nudMinValue.Value Then
                    Return nudMaxValue.Value
                Else
                    Return 0.0R
                End If
            End Get
            Set(ByVal value As Double)
                nudMaxValue.Value = CDec(value)
            End Set
        End Property

        ''' <summary>
        ''' True logs only the values outside the range instead of those inside it.
        ''' </summary>
        Friend Property Invert() As Boolean
            Get
                Return chkInvert.Checked
            End Get
            Set(ByVal value As Boolean)
                chkInvert.Checked = value
            End Set
        End Property

    End Class


End Namespace
