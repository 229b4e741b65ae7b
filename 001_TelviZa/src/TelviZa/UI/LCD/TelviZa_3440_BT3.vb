' Renders a meter reading onto an LCD-style control from the base class's Data. The panel is blue
' with white text, or all black when there is no data. OnPaint fills the background, then picks
' one of four body layouts by checking which extra reading slots are set, then draws the header
' row on top: time, range mode, Hold, REL, range/unit and mode markers. Each layout formats its
' numbers through FormatValue. Positions come from the constant table, scaled either by the base
' class's MulX/MulY or by the ratio of the current DPI to 96.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports TelviZa.Devices

Namespace TelviZa.UI.LCD
    ''' <summary>
    ''' Flush buttons
    ''' </summary>
    ''' <remarks>PT30/31/32 All0</remarks>
    <ComVisible(False)> _
    Friend Class TelviZa_3440_BT3 : Inherits LcdBase
#Region "Position constants"
        'see pdf

        'Info Zeile
        Private Const posYInfo As Single = 4
        ''' <summary>
        ''' This is an offset from the horizontal centre of the control, not an absolute position;
        ''' OnPaint adds it to Width \ 2, so a negative value moves the clock left of centre.
        ''' </summary>
        Private Const posXInfoTimeO As Single = -45
        ''' <summary>
        ''' Height of the framed header strip; OnPaint scales it by MulX and draws the outline
        ''' rectangle that tall.
        ''' </summary>
        Private Const sizHInfo As Single = 16

        'Header zeile
        Private Const posYHead As Single = 20
        ''' <summary>
        ''' The AC+DC and LPF tags sit lower than the range/unit text at posYHead, so they fit
        ''' beside it as small captions.
        ''' </summary>
        Private Const posYAcDc As Single = 28
        Private Const posYLpf As Single = 28
        Private Const posYHold As Single = 18
        Private Const posYRel As Single = 18
        Private Const posYRange As Single = 4


        Private Const posXHeadRangeUnitO As Single = 120
        Private Const posXHeadAcDcO As Single = 145
        Private Const posXHeadLpfO As Single = 155
        Private Const posXHold As Single = 75
        Private Const posXRel As Single = 56
        Private Const posXHeadRangeO As Single = 1

        '1 line
        'Main
        Private Const posX1Line1st As Single = -5
        ''' <summary>
        ''' The 1-, 2- and 3-line positions are in 96-dpi units and are converted with value / 96 *
        ''' Dpi. For example, 45 at DpiY 144 becomes 67.5.
        ''' </summary>
        Private Const posY1Line1st As Single = 45

        '2 line
        'Main
        Private Const posX2Line1st As Single = -5
        Private Const posY2Line1st As Single = 35

        'Sec
        Private Const posX2Line2nd As Single = 37
        Private Const posY2Line2nd As Single = 70

        '3 line
        'Main
        Private Const posX3Line1st As Single = -5
        Private Const posY3Line1st As Single = 35
        'Sec
        Private Const posX3Line2nd As Single = 37
        Private Const posY3Line2nd As Single = 65
        'Third
        Private Const posX3Line3rd As Single = 37
        Private Const posY3Line3rd As Single = 80


        '4 line
        'Main
        Private Const posX4Line1st As Single = -5
        ''' <summary>
        ''' Unlike the other layouts, the 4-line positions are scaled by MulX/MulY rather than by
        ''' the DPI ratio, so changing them needs the same scaling kept in mind.
        ''' </summary>
        Private Const posY4Line1st As Single = 35


        'Sec
        'Line
        Private Const posX4Line2ndLbl As Single = 7
        Private Const posY4Line2ndLbl As Single = 63
        'Val
        Private Const posX4Line2nd As Single = 45
        Private Const posY4Line2nd As Single = 63

        'Third
        'Line
        Private Const posX4Line3rdLbl As Single = 7
        Private Const posY4Line3rdLbl As Single = 76
        'Val
        Private Const posX4Line3rd As Single = 45
        Private Const posY4Line3rd As Single = 76


        'fourth
        'Line
        Private Const posX4Line4thLbl As Single = 7
        Private Const posY4Line4thLbl As Single = 89
        'Val
        Private Const posX4Line4th As Single = 45
        Private Const posY4Line4th As Single = 89

#End Region
        Private Shared ReadOnly ForeColor As Color = Color.White
        Private Shared ReadOnly BackColor As Color = Color.DarkBlue
        Private Shared ReadOnly OffColor As Color = Color.Black

        ''' <summary>
        ''' This one font instance also serves the range, Hold, REL and LPF captions through the
        ''' aliases below, so changing it restyles all of them at once.
        ''' </summary>
        Private Shared ReadOnly TopFont As New Font(SystemFonts.DefaultFont.Name, 8.2F, FontStyle.Regular, GraphicsUnit.Point)


        Private Shared ReadOnly RangeFont As Font = TopFont
        Private Shared ReadOnly HoldFont As Font = TopFont


        Private Shared ReadOnly RelFont As Font = TopFont

        Private Shared ReadOnly RangeUnitFont As New Font(FixedFont.Name, 18F, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly OneLineFont As New Font(FixedFont.Name, 40F, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly MultiLineFontPri As New Font(FixedFont.Name, 30F, FontStyle.Bold, GraphicsUnit.Point)

        ''' <summary>
        ''' The AC+DC caption uses a smaller 7-point font than the other header captions so it fits
        ''' beside the range/unit text.
        ''' </summary>
        Private Shared ReadOnly MultiLineAcDcFont As New Font(SystemFonts.DefaultFont.Name, 7F, FontStyle.Regular, GraphicsUnit.Point)

        Private Shared ReadOnly MultiLineLpfFont As Font = TopFont

        Private Shared ReadOnly MultiLineFontSec2 As New Font(FixedFont.Name, 20F, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly MultiLineFontSec3 As New Font(FixedFont.Name, 15F, FontStyle.Bold, GraphicsUnit.Point)

        Private Shared ReadOnly MultiLineFontSec4 As New Font(FixedFont.Name, 13F, FontStyle.Bold, GraphicsUnit.Point)

        ''' <summary>
        ''' Pens, brushes and fonts are Shared, so every instance of this control and of its
        ''' subclass draws with the same objects.
        ''' </summary>
        Private Shared ReadOnly ForePen As New Pen(ForeColor)
        Private Shared ReadOnly ForeBrush As New SolidBrush(ForeColor)
        Private Shared ReadOnly BackBrush As New SolidBrush(BackColor)
        Private Shared ReadOnly OffBrush As New SolidBrush(OffColor)


        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' Draw the conted
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12


            ' DeviceData is the device-specific view of Data, needed for members such as
            ' DeviceDateTime and Peak; the generic Data reference is used for everything else.
            Dim DeviceData As Devices.TelviZa_3440_BT3 = DirectCast(Data, Devices.TelviZa_3440_BT3)
            If Data Is Nothing Then
                e.Graphics.FillRectangle(OffBrush, 0, 0, Me.Width, Me.Height)
            Else
                ' The background must be filled before the body and the header, because each later
                ' DrawString paints over it. The body layout is chosen by the highest set slot:
                ' Forth wins over Third, which wins over Secondary.
                e.Graphics.FillRectangle(BackBrush, 0, 0, Me.Width, Me.Height)

                'Bottom lines
                If Data.Forth.IsSet Then
                    OnPaint4Line(e, DeviceData)
                ElseIf Data.Third.IsSet Then
                    OnPaint3Line(e, DeviceData)
                ElseIf Data.Secondary.IsSet Then
                    OnPaint2Line(e, DeviceData)
                Else
                    OnPaint1Line(e, DeviceData)
                End If
            End If

            'Header 
            If Not Data Is Nothing Then
                ' The width minus one keeps the right edge of the outline inside the client area.
                e.Graphics.DrawRectangle(ForePen, 0, 0, Me.Width - 1, CInt(sizHInfo * MulX))

                ' A DeviceDateTime equal to Nothing means the default DateTime, so no clock is
                ' drawn until the device has supplied a time.
                If Not DeviceData.DeviceDateTime = Nothing Then
                    ' Worked example: with Width 200 and MulX 1, the time starts at x = 100 +
                    ' (-45) = 55.
                    e.Graphics.DrawString(String.Format("{0:HH:mm}", DeviceData.DeviceDateTime), TopFont, ForeBrush, (Me.Width \ 2) + (posXInfoTimeO * MulX), posYInfo * MulY)
                End If

                Dim rangeUnit As String = Data.Primary.Range & Data.Primary.Unit
                ' Only one suffix is appended, by priority Beep, Diode, AC, DC. With both AC and
                ' DC set, "~" is used here and the separate "AC+DC" caption below marks the
                ' combined mode.
                If Data.Beep Then
                    rangeUnit &= "»"
                ElseIf Data.Diode Then
                    rangeUnit &= "►"
                ElseIf Data.AC Then
                    rangeUnit &= "~"
                ElseIf Data.DC Then
                    rangeUnit &= "="
                End If

                e.Graphics.DrawString(rangeUnit, RangeUnitFont, ForeBrush, (posXHeadRangeUnitO * MulX), posYHead * MulY)
                If Data.AC And Data.DC Then
                    e.Graphics.DrawString("AC+DC", MultiLineAcDcFont, ForeBrush, posXHeadAcDcO * MulX, posYAcDc * MulY)
                End If
                If Data.LPF Then
                    e.Graphics.DrawString("LPF", MultiLineLpfFont, ForeBrush, posXHeadLpfO * MulX, posYLpf * MulY)
                End If

                Dim RangeText As String = Nothing
                ' Exactly one of the two texts is chosen, so a range caption is drawn whenever
                ' Data is present.
                If Data.Auto Then
                    RangeText = "Auto range"
                Else
                    RangeText = "Manual Range"
                End If

                If Not String.IsNullOrEmpty(RangeText) Then
                    e.Graphics.DrawString(RangeText, RangeFont, ForeBrush, posXHeadRangeO * MulX, posYRange * MulY)
                End If

                If Data.Hold Then
                    e.Graphics.DrawString("Hold", HoldFont, ForeBrush, posXHold * MulX, posYHold * MulY)
                End If
                If Data.REL Then
                    e.Graphics.DrawString("REL", RelFont, ForeBrush, posXRel * MulX, posYRel * MulY)
                End If
            End If
        End Sub

        Private Sub OnPaint1Line(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal DeviceData As Devices.TelviZa_3440_BT3)
            Dim PrimaryText As String = FormatValue(Data.Primary.Value)

            ' The single reading uses the largest font, so no secondary positions are needed in
            ' this layout.
            e.Graphics.DrawString(PrimaryText, OneLineFont, ForeBrush, posX1Line1st / 96 * DpiX, posY1Line1st / 96 * DpiY)
        End Sub
        Private Sub OnPaint2Line(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal DeviceData As Devices.TelviZa_3440_BT3)
            Dim PrimaryText As String = FormatValue(Data.Primary.Value)

            e.Graphics.DrawString(PrimaryText, MultiLineFontPri, ForeBrush, posX2Line1st / 96 * DpiX, posY2Line1st / 96 * DpiY)


            ' Secondary lines carry their own range and unit after a space, because they can
            ' differ from the primary unit shown in the header.
            Dim SecText As String = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
            e.Graphics.DrawString(SecText, MultiLineFontSec2, ForeBrush, posX2Line2nd / 96 * DpiX, posY2Line2nd / 96 * DpiY)

        End Sub
        Private Sub OnPaint3Line(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal DeviceData As Devices.TelviZa_3440_BT3)
            Dim PrimaryText As String = FormatValue(Data.Primary.Value)

            e.Graphics.DrawString(PrimaryText, MultiLineFontPri, ForeBrush, posX3Line1st / 96 * DpiX, posY3Line1st / 96 * DpiY)


            Dim SecText As String = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
            Dim ThirdText As String = FormatValue(Data.Third.Value) & " " & Data.Third.Range & Data.Third.Unit

            ' In AC+DC mode the two smaller lines are tagged "~" and "=" to show which reading is
            ' the AC part and which is the DC part.
            If Data.AC AndAlso Data.DC Then
                SecText &= "~"
                ThirdText &= "="
            End If

            e.Graphics.DrawString(SecText, MultiLineFontSec3, ForeBrush, posX3Line2nd / 96 * DpiX, posY3Line2nd / 96 * DpiY)
            e.Graphics.DrawString(ThirdText, MultiLineFontSec3, ForeBrush, posX3Line3rd / 96 * DpiX, posY3Line3rd / 96 * DpiY)

        End Sub
        Private Sub OnPaint4Line(ByVal e As System.Windows.Forms.PaintEventArgs, ByVal DeviceData As Devices.TelviZa_3440_BT3)
            Dim SecLabel As String = String.Empty
            Dim ThirdLabel As String = String.Empty
            Dim FourthLabel As String = String.Empty

            ' Peak is tested before Min/Max, so when both are active the labels read
            ' PMAX/AVG/PMIN. When neither applies, the labels stay empty and only the values are
            ' drawn.
            If DeviceData.Peak Then
                SecLabel = "PMAX"
                ThirdLabel = "AVG"
                FourthLabel = "PMIN"
            ElseIf Data.Min AndAlso Data.Max Then
                SecLabel = "MAX"
                ThirdLabel = "AVG"
                FourthLabel = "MIN"
            End If

            If Not String.IsNullOrEmpty(SecLabel) Then
                e.Graphics.DrawString(SecLabel, MultiLineFontSec4, ForeBrush, posX4Line2ndLbl * MulX, posY4Line2ndLbl * MulY)
            End If
            If Not String.IsNullOrEmpty(ThirdLabel) Then
                e.Graphics.DrawString(ThirdLabel, MultiLineFontSec4, ForeBrush, posX4Line3rdLbl * MulX, posY4Line3rdLbl * MulY)
            End If
            If Not String.IsNullOrEmpty(FourthLabel) Then
                e.Graphics.DrawString(FourthLabel, MultiLineFontSec4, ForeBrush, posX4Line4thLbl * MulX, posY4Line4thLbl * MulY)
            End If

            ' The primary value is drawn after the labels, at the shared 30-point primary size, so
            ' its position is independent of whether labels exist.
            Dim PrimaryText As String = FormatValue(Data.Primary.Value)
            e.Graphics.DrawString(PrimaryText, MultiLineFontPri, ForeBrush, posX4Line1st * MulX, posY4Line1st * MulY)

            Dim SecText As String = FormatValue(Data.Secondary.Value) & " " & Data.Secondary.Range & Data.Secondary.Unit
            e.Graphics.DrawString(SecText, MultiLineFontSec4, ForeBrush, posX4Line2nd * MulX, posY4Line2nd * MulY)
            Dim ThirdText As String = FormatValue(Data.Third.Value) & " " & Data.Third.Range & Data.Third.Unit
            e.Graphics.DrawString(ThirdText, MultiLineFontSec4, ForeBrush, posX4Line3rd * MulX, posY4Line3rd * MulY)
            Dim FourthText As String = FormatValue(Data.Forth.Value) & " " & Data.Forth.Range & Data.Forth.Unit
            e.Graphics.DrawString(FourthText, MultiLineFontSec4, ForeBrush, posX4Line4th * MulX, posY4Line4th * MulY)
        End Sub

        ''' <summary>
        ''' Returns a sign character plus six characters, or "   OL " for an infinite value such as
        ''' an overload.
        ''' </summary>
        Private Function FormatValue(ByVal Value As Double) As String
            If Double.IsInfinity(Value) Then
                Return "   OL "
            End If

            'Max: -1999
            Dim SignValue As String = Value.ToString("####0.0000", App.ICul)
            ' The "####0.0000" format always yields at least one integer digit and four decimals,
            ' so the unsigned text is at least six characters long and Substring(0, 6) cannot run
            ' short.
            Dim NumberValue As String = SignValue.TrimStart("-"c)

            ' Truncation, not rounding, fits the text to six characters. For example, 1.5 becomes
            ' "1.5000" and then " 1.5000"; -12.34 becomes "12.3400" and then "-12.340"; 123.456
            ' becomes " 123.45".
            If Value < 0 Then
                NumberValue = "-" & NumberValue.Substring(0, 6)
            Else
                NumberValue = " " & NumberValue.Substring(0, 6)
            End If
            Return NumberValue
        End Function
    End Class
End Namespace
