' Paints two LCD faces, both built on LcdBase, from the reading held in Data. Each class sets its
' label points once in a shared constructor with the base's GetRelPoint and GetAbsPoint, and every
' OnPaint call then reads those shared points. When Data is Nothing, OnPaint draws every label,
' symbol and a row of eights, then calls GrayOut. Otherwise it draws only the flags set in Data,
' plus the units and prefixes whose strings match the primary reading, and formats the primary
' value into the digit area. The second face also blanks leading zeros, shows overload and
' underload differently, and draws a bar graph.
#Region "Imports"

Imports System.Drawing.Text
Imports System.Runtime.InteropServices

#End Region

Namespace TelviZa.UI.LCD
    ''' <summary>
    ''' Four-digit face. Its n, µ, m, k and M prefixes are chosen from the range string alone,
    ''' whatever the unit, and each has one fixed spot.
    ''' </summary>
    <ComVisible(False)> Friend Class TelviZa_3415
        Inherits LcdBase

#Region " Properties "

        ''' <summary>
        ''' One font shared by every instance of this face. It is built once from GetFont(24) and
        ''' used for every text label.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font
        ''' <summary>
        ''' Row constants for the six label lines. Each is the first argument to GetRelPoint for the
        ''' points declared after it, so changing one moves that whole row.
        ''' </summary>
        Private Const PosYLine1 As Integer = 27
        Private Shared ReadOnly PosAPO As Point
        Private Shared ReadOnly PosRS232 As Point
        Private Shared ReadOnly PoshFE As Point
        Private Shared ReadOnly PosHold As Point
        Private Shared ReadOnly PosRel As Point
        Private Shared ReadOnly PosMax As Point
        Private Shared ReadOnly PosMin As Point
        Private Const PosYLine2 As Integer = 37
        Private Shared ReadOnly PosAuto As Point
        Private Shared ReadOnly PosBatt As Point
        Private Const PosYLine3 As Integer = 52
        Private Shared ReadOnly PosDC As Point
        Private Shared ReadOnly PosDiode As Point
        Private Shared ReadOnly PosCont As Point
        Private Const PosYLine4 As Integer = 58
        Private Shared ReadOnly PosPercent As Point
        Private Shared ReadOnly PosDegreeC As Point
        Private Shared ReadOnly PosDegreeF As Point
        Private Const PosYLine5 As Integer = 67
        Private Shared ReadOnly Posk As Point
        Private Shared ReadOnly PosMega As Point
        Private Shared ReadOnly PosOhmega As Point
        Private Shared ReadOnly PosHz As Point
        Private Const PosYLine6 As Integer = 75
        Private Shared ReadOnly PosAC As Point
        Private Shared ReadOnly Posn As Point
        Private Shared ReadOnly Posµ As Point
        Private Shared ReadOnly Posm As Point
        Private Shared ReadOnly PosF As Point
        Private Shared ReadOnly PosA As Point
        Private Shared ReadOnly PosV As Point
        ''' <summary>
        ''' Origin of the large digit string. It is the only point here set with GetAbsPoint rather
        ''' than GetRelPoint.
        ''' </summary>
        Private Shared ReadOnly PosBigLcd As Point

#End Region

#Region " Init Pos "

        ''' <summary>
        ''' Runs once per type before first use. The annunciators run along the top, the digits sit
        ''' on the left and the units stand in a block right of them, line by line.
        ''' </summary>
        Shared Sub New()
            ' Shared ReadOnly fields can only be assigned in this constructor. Any point left out
            ' here keeps the Point default of (0, 0), and its label is drawn there.
            TextFont = GetFont(24)

            ' Within a row only the second argument changes, stepping labels to the right. The
            ' third argument is 138 or 150 for text and 100 or 96 for the drawn symbols.
            PosAPO = GetRelPoint(PosYLine1, 6, 138)
            PosRS232 = GetRelPoint(PosYLine1, 32, 138)
            PoshFE = GetRelPoint(PosYLine1, 76, 138)
            PosHold = GetRelPoint(PosYLine1, 120, 138)
            PosRel = GetRelPoint(PosYLine1, 136, 138)
            PosMax = GetRelPoint(PosYLine1, 162, 138)
            PosMin = GetRelPoint(PosYLine1, 192, 138)

            PosAuto = GetRelPoint(PosYLine2, 6, 138)
            PosBatt = GetRelPoint(PosYLine2, 150, 100)

            PosDC = GetRelPoint(PosYLine3, 130, 150)
            PosDiode = GetRelPoint(PosYLine3, 118, 96)
            PosCont = GetRelPoint(PosYLine3, 144, 96)

            PosPercent = GetRelPoint(PosYLine4, 130, 150)
            PosDegreeC = GetRelPoint(PosYLine4, 148, 150)
            PosDegreeF = GetRelPoint(PosYLine4, 168, 150)

            Posk = GetRelPoint(PosYLine5, 148, 150)
            PosMega = GetRelPoint(PosYLine5, 160, 150)
            PosOhmega = GetRelPoint(PosYLine5, 174, 150)
            PosHz = GetRelPoint(PosYLine5, 190, 150)

            PosAC = GetRelPoint(PosYLine6, 130, 150)
            Posn = GetRelPoint(PosYLine6, 148, 150)
            Posµ = GetRelPoint(PosYLine6, 160, 150)
            Posm = GetRelPoint(PosYLine6, 172, 150)
            PosF = GetRelPoint(PosYLine6, 188, 150)
            PosA = GetRelPoint(PosYLine6, 200, 150)
            PosV = GetRelPoint(PosYLine6, 212, 150)

            PosBigLcd = GetAbsPoint(4, 74)
        End Sub

#End Region

#Region " OnPaint "

        ''' <summary>
        ''' Redraws the whole face on each paint. Nothing is cached between calls, so a change to
        ''' Data shows only at the next paint.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' The base paint runs first, so anything it draws lies under the labels drawn here.
            MyBase.OnPaint(e)
            ' These settings belong to this paint's Graphics object and must be set again on every
            ' call. 12 is the highest TextContrast GDI+ accepts.
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12
            ' With no reading, every annunciator, unit and symbol is drawn and then GrayOut is
            ' called on the result, so the idle face shows the full layout.
            If Data Is Nothing Then
                e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
                e.Graphics.DrawString("PC-LINK", TextFont, ForeBrush, PosRS232)
                e.Graphics.DrawString("NCVhFE", TextFont, ForeBrush, PoshFE)
                e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                ' Fills each digit place with 8, plus the sign and the point.
                DrawBigLCD("-888.8", PosBigLcd, e.Graphics)
                GrayOut(e.Graphics)
            Else
                ' In the live branch each flag in Data controls one label. A false flag just
                ' leaves its spot as the base painted it.
                If Data.APO Then e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
                ' PC-LINK has no condition and is drawn in the idle and the live face alike.
                e.Graphics.DrawString("PC-LINK", TextFont, ForeBrush, PosRS232)
                If Data.Hold Then e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
                If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                ' Unit and range are compared as exact strings. A reading must use the same
                ' characters as here, such as this µ and this Ω, or no label appears.
                If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                ' k and M depend only on Range. Unit "Ω" with Range "k" lights both k and Ω.
                If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                ' n, µ and m also depend on Range alone, so Range "m" lights the same m beside V,
                ' A or F.
                If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                ' IsInfinity is true for both signs, so positive and negative infinity both read
                ' OL on this face.
                If Double.IsInfinity(Data.Primary.Value) Then
                    DrawBigLCD("  OL ", PosBigLcd, e.Graphics)
                Else
                    ' Pads to at least four digits with the culture from App.ICul: RawValue 57
                    ' gives "0057". A RawValue above 9999 gives five or more characters and widens
                    ' the string.
                    Dim t As String = Data.Primary.RawValue.ToString("0000", App.ICul)
                    ' DecimalPos counts the digits before the point: RawValue 123 with DecimalPos
                    ' 2 gives "0123", then "01.23". Zero or less adds no point. A position past
                    ' the string's end makes String.Insert throw.
                    If Data.Primary.DecimalPos > 0 Then
                        t = t.Insert(Data.Primary.DecimalPos, ".")
                    End If
                    ' The sign takes a leading cell of its own, a space when not negative, so the
                    ' digits keep their place. "01.23" with Value -1.23 draws "-01.23". Leading
                    ' zeros are not blanked on this face.
                    DrawBigLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & t, PosBigLcd, e.Graphics)
                End If
            End If
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Five-digit face with a bar graph. Prefixes are grouped by unit family, so µ and m each have
    ''' a spot for F and another for A and V, while k and M sit beside Ω and Hz.
    ''' </summary>
    <ComVisible(False)> Friend NotInheritable Class TelviZa_3430
        Inherits LcdBase

#Region " Properties "

        ''' <summary>
        ''' Main font for all labels except one, built once in the shared constructor.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font
        ''' <summary>
        ''' Smaller font, used only for the PC-LINK label.
        ''' </summary>
        Private Shared ReadOnly SmallFont As Font
        ''' <summary>
        ''' Rows sit closer here than on the four-digit face, running downward through the six
        ''' constants.
        ''' </summary>
        Private Const PosYLine1 As Integer = 26
        Private Shared ReadOnly PosAuto As Point
        Private Shared ReadOnly PosDiode As Point
        Private Shared ReadOnly PosCont As Point
        Private Shared ReadOnly PosHold As Point
        Private Shared ReadOnly PosMax As Point
        Private Shared ReadOnly PosMin As Point
        Private Shared ReadOnly PosRel As Point
        Private Shared ReadOnly PosPMax As Point
        Private Shared ReadOnly PosPMin As Point
        Private Const PosYLine2 As Integer = 35
        Private Shared ReadOnly PosBatt As Point
        Private Shared ReadOnly PosUSB As Point
        Private Const PosYLine3 As Integer = 43
        Private Shared ReadOnly PosDC As Point
        Private Shared ReadOnly PosnF As Point
        Private Shared ReadOnly PosµF As Point
        Private Shared ReadOnly PosmF As Point
        Private Shared ReadOnly PosF As Point
        Private Const PosYLine4 As Integer = 50
        Private Shared ReadOnly PosDegreeC As Point
        Private Shared ReadOnly PosDegreeF As Point
        Private Shared ReadOnly PosPercent As Point
        Private Const PosYLine5 As Integer = 57
        Private Shared ReadOnly PosAC As Point
        Private Shared ReadOnly PosµAV As Point
        Private Shared ReadOnly PosmAV As Point
        Private Shared ReadOnly PosV As Point
        Private Shared ReadOnly PosA As Point
        Private Const PosYLine6 As Integer = 65
        Private Shared ReadOnly PosAPO As Point
        Private Shared ReadOnly Posk As Point
        Private Shared ReadOnly PosMega As Point
        Private Shared ReadOnly PosOhmega As Point
        Private Shared ReadOnly PosHz As Point
        ''' <summary>
        ''' Origins of the digit string and the bar graph, both set as absolute points.
        ''' </summary>
        Private Shared ReadOnly PosLcd As Point
        Private Shared ReadOnly PosBar As Point

#End Region

#Region " Init Pos "

        ''' <summary>
        ''' Runs once per type before first use. Like the 3415 panel, with the F prefixes and the A/V
        ''' prefixes on lines of their own and the bar graph along the bottom.
        ''' </summary>
        Shared Sub New()
            ' As on the other face, every Shared ReadOnly point must be given its value in this
            ' constructor.
            TextFont = GetFont(24)
            SmallFont = GetFont(18)

            PosAuto = GetRelPoint(PosYLine1, 4, 138)
            PosDiode = GetRelPoint(PosYLine1, 26, 98)
            PosCont = GetRelPoint(PosYLine1, 46, 98)
            PosHold = GetRelPoint(PosYLine1, 88, 138)
            PosMax = GetRelPoint(PosYLine1, 116, 138)
            PosMin = GetRelPoint(PosYLine1, 138, 138)
            PosRel = GetRelPoint(PosYLine1, 158, 138)
            PosPMax = GetRelPoint(PosYLine1, 178, 138)
            PosPMin = GetRelPoint(PosYLine1, 206, 138)

            PosBatt = GetRelPoint(PosYLine2, 3, 98)
            PosUSB = GetRelPoint(PosYLine2, 196, 140)

            PosDC = GetRelPoint(PosYLine3, 136, 140)
            ' The capacitance row has its own n, µ and m points. They are separate from the µ and
            ' m on the current and voltage row.
            PosnF = GetRelPoint(PosYLine3, 166, 140)
            PosµF = GetRelPoint(PosYLine3, 176, 140)
            PosmF = GetRelPoint(PosYLine3, 186, 140)
            PosF = GetRelPoint(PosYLine3, 200, 140)

            PosDegreeC = GetRelPoint(PosYLine4, 166, 140)
            PosDegreeF = GetRelPoint(PosYLine4, 186, 140)
            PosPercent = GetRelPoint(PosYLine4, 206, 140)

            PosAC = GetRelPoint(PosYLine5, 136, 140)
            PosµAV = GetRelPoint(PosYLine5, 166, 140)
            PosmAV = GetRelPoint(PosYLine5, 176, 140)
            PosV = GetRelPoint(PosYLine5, 188, 140)
            PosA = GetRelPoint(PosYLine5, 200, 140)

            PosAPO = GetRelPoint(PosYLine6, 4, 140)
            Posk = GetRelPoint(PosYLine6, 166, 140)
            PosMega = GetRelPoint(PosYLine6, 176, 140)
            PosOhmega = GetRelPoint(PosYLine6, 188, 140)
            PosHz = GetRelPoint(PosYLine6, 202, 140)

            PosLcd = GetAbsPoint(10, 60)
            PosBar = GetAbsPoint(4, 88)
        End Sub

#End Region

#Region " On Paint "

        ''' <summary>
        ''' Same flow as the four-digit face, with the F and A/V prefixes gated by unit, zero
        ''' blanking and a bar graph added.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12
            ' The idle face draws every label, eights and a bar graph, then calls GrayOut. The bar
            ' graph call passes -45 with the same second argument, 44, that the live call uses.
            If Data Is Nothing Then
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("Pmax", TextFont, ForeBrush, PosPMax)
                e.Graphics.DrawString("Pmin", TextFont, ForeBrush, PosPMin)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                ' PC-LINK is the only label drawn with SmallFont. It is drawn with no condition in
                ' both branches.
                e.Graphics.DrawString("PC-LINK", SmallFont, ForeBrush, PosUSB)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                ' Fills each of the five digit places with 8, plus the sign and the point.
                DrawLCD("-8888.8", PosLcd, e.Graphics)
                DrawBargraph(-45, 44, False, PosBar, e.Graphics)
                GrayOut(e.Graphics)
            Else
                If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                If Data.Hold Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                If Data.PMax Then e.Graphics.DrawString("P-MAX", TextFont, ForeBrush, PosPMax)
                If Data.PMin Then e.Graphics.DrawString("P-MIN", TextFont, ForeBrush, PosPMin)
                If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("PC-LINK", SmallFont, ForeBrush, PosUSB)
                If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                ' Capacitance: the F and its n, µ or m prefix are drawn together only when the
                ' unit is F. A k or M range is still drawn by the Range tests further down,
                ' whatever the unit.
                If Data.Primary.Unit = "F" Then
                    If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                End If
                If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                ' For A and V, a µ or m range lights the prefix on their own row. A millivolt
                ' reading therefore shows m beside V, not in the F row.
                If Data.Primary.Unit = "A" OrElse Data.Primary.Unit = "V" Then
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                    If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                End If
                If Data.APO Then e.Graphics.DrawString("APO", TextFont, ForeBrush, PosAPO)
                ' k and M are tested on Range alone, for any unit.
                If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                ' The sign of infinity picks the text: positive infinity shows OL and negative
                ' infinity shows UL.
                If Double.IsPositiveInfinity(Data.Primary.Value) Then
                    DrawLCD("  OL  ", PosLcd, e.Graphics)
                ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
                    DrawLCD("  UL  ", PosLcd, e.Graphics)
                Else
                    ' Pads to at least five digits: RawValue 42 gives "00042".
                    Dim sValue As String = Data.Primary.RawValue.ToString("00000", App.ICul)
                    ' Blanking runs only when a point is inserted. With DecimalPos 0, RawValue 42
                    ' stays "00042".
                    If Data.Primary.DecimalPos > 0 Then
                        sValue = sValue.Insert(Data.Primary.DecimalPos, ".")
                        ' Stops one short of the end so sValue(i + 1) stays in range. The first
                        ' character that is not 0, or a zero right before the point, ends the
                        ' scan.
                        For i As Integer = 0 To sValue.Length - 2
                            If sValue(i) <> "0" OrElse sValue(i + 1) = "." Then
                                ' Replaces the i skipped zeros with spaces and keeps the width.
                                ' "000.42" stops at i = 2 and becomes "  0.42". "012.30" stops at
                                ' i = 1 and becomes " 12.30".
                                sValue = New String(" "c, i) & sValue.Substring(i)
                                Exit For
                            End If
                        Next
                    End If
                    ' The sign is added after blanking, so a negative value reads "-  0.42", with
                    ' the spaces between the sign and the digits.
                    DrawLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & sValue, PosLcd, e.Graphics)
                End If
                ' The bar graph is drawn only when BargraphVisible is set, using Data.Bargraph as
                ' its first argument and the same other arguments as the idle face.
                If Data.BargraphVisible Then DrawBargraph(Data.Bargraph, 44, False, PosBar, e.Graphics)
            End If
        End Sub

#End Region

    End Class
End Namespace
