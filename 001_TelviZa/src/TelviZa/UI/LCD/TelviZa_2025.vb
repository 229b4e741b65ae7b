' Two Windows Forms controls derived from LcdBase repaint a multimeter-style LCD from the
' inherited Data object. Each class works out its label and symbol positions once, in a shared
' constructor, and OnPaint reads them. When Data is Nothing, every label, symbol, a "-888.8"
' readout and a bargraph are drawn, then GrayOut is called. Otherwise each annunciator is drawn
' only when its flag is set or when Primary's unit or range string matches. The main readout shows
' "OL" for an infinite value; otherwise it pads Primary.RawValue to four digits, inserts a decimal
' point at DecimalPos and adds a sign column. The second control also clamps the bargraph, blanks
' leading zeros and draws a shadowed text logo after both branches.
Option Explicit On
Option Strict Off

Imports System.Drawing.Text

Namespace TelviZa.UI.LCD

    ''' <summary>
    ''' UI-Control emulating TelviZa 2025 LCD
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend Class TelviZa_2025
        Inherits LcdBase

        ''' <summary>
        ''' Built once by GetFont(24) in the shared constructor and used for every text label this
        ''' control draws, so all instances share one Font object.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font

#Region "Constants of labels"
        ''' <summary>
        ''' Each row constant is passed as the first argument to GetRelPoint for the labels grouped
        ''' under it, so moving a whole row means changing one value (15, 31, 40, 56 and 65 here).
        ''' </summary>
        Const PosYLine1 = 15

        Private Shared ReadOnly PosBatt As Point
        Private Shared ReadOnly PosMax As Point
        Private Shared ReadOnly PosMin As Point
        Private Shared ReadOnly PosHold As Point
        Private Shared ReadOnly PosRel As Point
        Private Shared ReadOnly PosRS232 As Point
        Private Shared ReadOnly PosCont As Point
        Private Shared ReadOnly PosDiode As Point

        Const PosYLine2 = 31

        Private Shared ReadOnly PosDC As Point
        Private Shared ReadOnly PosPercent As Point
        Private Shared ReadOnly PoshFE As Point

        Const PosYLine3 = 40
        Private Shared ReadOnly PosAC As Point
        Private Shared ReadOnly Posn As Point
        Private Shared ReadOnly Posm As Point
        Private Shared ReadOnly Posµ As Point
        Private Shared ReadOnly PosV As Point
        Private Shared ReadOnly PosA As Point
        Private Shared ReadOnly PosF As Point
        ''' <summary>
        ''' Shares row 3 with the unit labels but is the only GetRelPoint call here with 150 rather
        ''' than 138 as its last argument.
        ''' </summary>
        Private Shared ReadOnly PosBigLcd As Point

        Const PosYLine4 = 56
        Private Shared ReadOnly PosAuto As Point
        Private Shared ReadOnly PosRpm As Point
        Private Shared ReadOnly PosDegreeC As Point
        Private Shared ReadOnly PosDegreeF As Point

        Const PosYLine5 = 65
        Private Shared ReadOnly PosApo As Point
        Private Shared ReadOnly PosMega As Point
        Private Shared ReadOnly Posk As Point
        Private Shared ReadOnly PosOhmega As Point
        Private Shared ReadOnly PosHz As Point

        ''' <summary>
        ''' Positioned with GetAbsPoint instead of a row constant, so row changes do not move it.
        ''' </summary>
        Private Shared ReadOnly PosBar As Point

#End Region

        ''' <summary>
        ''' Runs once before the type is first used; the ReadOnly shared fields can only be assigned
        ''' here, and every instance draws from the same positions.
        ''' </summary>
        Shared Sub New()
            TextFont = GetFont(24)

            ' The row-1 annunciators differ only in their second argument (15 to 190), and all
            ' pass 138 as the third.
            PosBatt = GetRelPoint(PosYLine1, 15, 138)
            PosMax = GetRelPoint(PosYLine1, 30, 138)
            PosMin = GetRelPoint(PosYLine1, 45, 138)
            PosHold = GetRelPoint(PosYLine1, 63, 138)
            PosRel = GetRelPoint(PosYLine1, 94, 138)
            PosRS232 = GetRelPoint(PosYLine1, 123, 138)

            PosCont = GetRelPoint(PosYLine1, 170, 138)
            PosDiode = GetRelPoint(PosYLine1, 190, 138)

            PosDC = GetRelPoint(PosYLine2, 138, 138)
            PosPercent = GetRelPoint(PosYLine2, 163, 138)
            PoshFE = GetRelPoint(PosYLine2, 183, 138)

            PosAC = GetRelPoint(PosYLine3, 138, 138)

            Posn = GetRelPoint(PosYLine3, 160, 138)
            Posm = GetRelPoint(PosYLine3, 165, 138)
            Posµ = GetRelPoint(PosYLine3, 170, 138)
            PosV = GetRelPoint(PosYLine3, 177, 138)
            PosA = GetRelPoint(PosYLine3, 183, 138)
            PosF = GetRelPoint(PosYLine3, 189, 138)
            PosBigLcd = GetRelPoint(PosYLine3, 25, 150)

            PosAuto = GetRelPoint(PosYLine4, 10, 138)
            PosRpm = GetRelPoint(PosYLine4, 45, 138)
            PosDegreeC = GetRelPoint(PosYLine4, 65, 138)
            PosDegreeF = GetRelPoint(PosYLine4, 95, 138)

            PosApo = GetRelPoint(PosYLine5, 10, 138)
            PosMega = GetRelPoint(PosYLine5, 49, 138)
            Posk = GetRelPoint(PosYLine5, 60, 138)
            PosOhmega = GetRelPoint(PosYLine5, 67, 138)
            PosHz = GetRelPoint(PosYLine5, 90, 138)

            ' The bargraph origin is fixed in absolute terms, unlike the label rows above.
            PosBar = GetAbsPoint(69, 61)
        End Sub

        Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            ' Base painting runs first, so everything drawn below lands on top of whatever LcdBase
            ' draws.
            MyBase.OnPaint(e)
            ' ClearType grid fitting with TextContrast at 12, the top of the GDI+ 0–12 range,
            ' applies only to the text drawn after these lines.
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12

            ' With no data, every segment is drawn as a full test pattern rather than an empty
            ' display.
            If (Data Is Nothing) Then
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)

                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)

                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)

                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                ' All four digit positions show 8 and the sign is set, so every segment of the
                ' readout appears.
                DrawBigLCD("-888.8", PosBigLcd, e.Graphics)

                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("RPM", TextFont, ForeBrush, PosRpm)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

                e.Graphics.DrawString("APO", TextFont, ForeBrush, PosApo)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                ' Passes -61 with 60 as the second argument; the data branch passes Data.Bargraph
                ' with the same 60, so both states share one scale.
                DrawBargraph(-61, 60, False, PosBar, e.Graphics)

                ' Called after all segments are drawn, so it acts on the finished pattern; any
                ' label added to this branch must come before it.
                GrayOut(e.Graphics)
            Else
                ' Each annunciator below is drawn only when its flag is True or its string
                ' matches; anything unmatched is left undrawn.
                If (Data.Batt = True) Then
                    DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                End If

                If (Data.Max = True) Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If (Data.Min = True) Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                If (Data.Hold = True) Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                If (Data.REL = True) Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)

                ' RS232 is drawn whenever data exists, with no flag check, unlike MAX, MIN, HOLD
                ' and REL above.
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)

                If (Data.Beep = True) Then
                    DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                End If

                If (Data.Diode = True) Then
                    DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                End If

                If (Data.DC = True) Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                ' Primary.Unit holds one string, so at most one of the unit labels (%, hFE, V, A,
                ' F, °C, °F, Ω, Hz) can match in a single paint.
                If (Data.Primary.Unit = "%") Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                If (Data.Primary.Unit = "hFE") Then e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)

                If (Data.AC = True) Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                ' The "m" and "M" range checks only stay distinct when string comparison is
                ' case-sensitive; under a case-insensitive comparison a milli range would also
                ' light the mega label.
                If (Data.Primary.Range = "n") Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                If (Data.Primary.Unit = "V") Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                If (Data.Primary.Unit = "A") Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                If (Data.Primary.Unit = "F") Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                ' Either infinity shows "OL". Because of that, the NegativeInfinity test in the
                ' sign expression further down never sees an infinite value.
                If (Double.IsInfinity(Data.Primary.Value)) Then
                    DrawBigLCD("  OL ", PosBigLcd, e.Graphics)
                Else
                    ' The "0000" format pads to at least four digits using App.ICul, so RawValue
                    ' 123 becomes "0123" and 5 becomes "0005".
                    Dim sNum As String = Data.Primary.RawValue.ToString("0000", App.ICul)
                    ' Insert counts characters from the left: with "0123" and DecimalPos 1 the
                    ' result is "0.123". A DecimalPos of 0 leaves no point.
                    If (Data.Primary.DecimalPos > 0) Then
                        sNum = sNum.Insert(Data.Primary.DecimalPos, ".")
                    End If
                    ' A one-character sign column is always prefixed: "-" for a negative value,
                    ' otherwise a space, so " 0.123" and "-0.123" keep the same width.
                    DrawBigLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & sNum, PosBigLcd, e.Graphics)
                End If

                If (Data.Auto = True) Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                If (Data.Primary.Unit = "°C") Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If (Data.Primary.Unit = "°F") Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                If (Data.Primary.Range = "M") Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If (Data.Primary.Range = "k") Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If (Data.Primary.Unit = "Ω") Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                If (Data.Primary.Unit = "Hz") Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                ' The bar is drawn only when BargraphVisible is True, and the raw Data.Bargraph
                ' value is passed through without clamping.
                If (Data.BargraphVisible = True) Then
                    DrawBargraph(Data.Bargraph, 60, False, PosBar, e.Graphics)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' UI-Control emulating TelviZa 3315 LCD
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Friend NotInheritable Class TelviZa_3315
        Inherits LcdBase

        ''' <summary>
        ''' The layout differs from TelviZa_2025. Capacitance uses its own µ and m prefixes, REL is
        ''' shown as "Δ", and a text logo is drawn over both states.
        ''' </summary>
        Private Shared ReadOnly LogoFont As Font
        ''' <summary>
        ''' Size 8 versus 16 for LogoFont, so the registered mark is drawn smaller than the logo
        ''' text.
        ''' </summary>
        Private Shared ReadOnly LogoRFont As Font
        ''' <summary>
        ''' Both logo brushes are created once and shared by all instances of the control.
        ''' </summary>
        Private Shared ReadOnly LogoBrush As SolidBrush
        ''' <summary>
        ''' The shadow brush is drawn first, offset by one pixel, and the main brush covers it, so
        ''' only the offset edge shows.
        ''' </summary>
        Private Shared ReadOnly LogoShadow As SolidBrush
        ''' <summary>
        ''' These are PointF so the shadow pass can add 1 to X and Y and pass floating coordinates
        ''' to DrawString.
        ''' </summary>
        Private Shared ReadOnly LogoPos1 As PointF
        Private Shared ReadOnly LogoPos2 As PointF
        Private Shared ReadOnly LogoPos3 As PointF
        Private Shared ReadOnly TextFont As Font

#Region "Constants for labels"
        ''' <summary>
        ''' Only the top two label rows are placed with these row constants; most of the lower
        ''' labels use absolute points set in the shared constructor.
        ''' </summary>
        Const PosYLine1 = 7
        Private Shared ReadOnly PosMega As Point
        Private Shared ReadOnly Posk As Point
        Private Shared ReadOnly PosOhmega As Point
        Private Shared ReadOnly PosHz As Point
        Private Shared ReadOnly PosCont As Point
        Private Shared ReadOnly PosDegreeC As Point
        Private Shared ReadOnly PosDegreeF As Point

        Const PosYLine2 = 15
        Private Shared ReadOnly PosDiode As Point

        ''' <summary>
        ''' Posµ and Posm serve every unit except F, while Posµ2 and Posm2 are used only for farads,
        ''' so a prefix appears in one place or the other, never both.
        ''' </summary>
        Private Shared ReadOnly Posµ As Point
        Private Shared ReadOnly Posm As Point
        Private Shared ReadOnly PosV As Point
        Private Shared ReadOnly PosA As Point
        Private Shared ReadOnly Posn As Point
        Private Shared ReadOnly Posµ2 As Point
        Private Shared ReadOnly Posm2 As Point
        Private Shared ReadOnly PosF As Point

        Private Shared ReadOnly PosBar As Point

        Private Shared ReadOnly PosAC As Point
        Private Shared ReadOnly PosNegative As Point
        Private Shared ReadOnly PosDC As Point
        Private Shared ReadOnly PosBatt As Point

        Private Shared ReadOnly PosBigLcd As Point

        Const PosYLine3 = 103
        Private Shared ReadOnly PosRS232 As Point
        Private Shared ReadOnly PosHold As Point
        Private Shared ReadOnly PosRel As Point
        Private Shared ReadOnly PosAuto As Point
        Private Shared ReadOnly PosMax As Point
        Private Shared ReadOnly PosMin As Point
#End Region

        ''' <summary>
        ''' Runs once per type; every position and the logo resources here are fixed for the
        ''' lifetime of the program.
        ''' </summary>
        Shared Sub New()
            LogoFont = GetFont(16)
            LogoRFont = GetFont(8)
            ' A SolidBrush stores a color value, so the logo keeps the ForeColor and BackColor in
            ' effect at type initialization, even if they change later.
            LogoBrush = New SolidBrush(ForeColor)
            ' Alpha 127 of 255 makes the shadow roughly half transparent over the background.
            LogoShadow = New SolidBrush(Color.FromArgb(127, BackColor))
            LogoPos1 = GetAbsPoint(45, 12)
            LogoPos2 = GetAbsPoint(91, 14)
            LogoPos3 = GetAbsPoint(112, 12)

            TextFont = GetFont(24)

            PosMega = GetRelPoint(PosYLine1, 30, 150)
            Posk = GetRelPoint(PosYLine1, 60, 150)
            PosOhmega = GetRelPoint(PosYLine1, 75, 140)

            PosHz = GetRelPoint(PosYLine1, 93, 150)
            PosCont = GetRelPoint(PosYLine1, 117, 138)

            PosDegreeC = GetRelPoint(PosYLine1, 142, 150)
            PosDegreeF = GetRelPoint(PosYLine1, 160, 150)

            PosDiode = GetRelPoint(PosYLine2, 18, 139)

            Posµ = GetRelPoint(PosYLine2, 42, 146)
            Posm = GetRelPoint(PosYLine2, 58, 145)
            PosV = GetRelPoint(PosYLine2, 74, 150)
            PosA = GetRelPoint(PosYLine2, 90, 150)
            Posn = GetRelPoint(PosYLine2, 105, 140)

            Posµ2 = GetRelPoint(PosYLine2, 119, 148)
            Posm2 = GetRelPoint(PosYLine2, 135, 145)
            PosF = GetRelPoint(PosYLine2, 151, 151)

            ' The bargraph origin, like the readout and the bottom-row labels below, uses absolute
            ' points rather than a row constant.
            PosBar = GetAbsPoint(25, 46)

            PosAC = GetAbsPoint(91, 75)
            PosNegative = GetAbsPoint(86, 75)
            PosDC = GetAbsPoint(89, 75)
            PosBatt = GetAbsPoint(64, 85)
            PosBigLcd = GetAbsPoint(12, 72)
            PosRS232 = GetAbsPoint(3, 99)
            PosHold = GetAbsPoint(51, 99)
            PosRel = GetAbsPoint(69, 99)
            PosAuto = GetAbsPoint(87, 99)
            PosMax = GetAbsPoint(10, 103)
            PosMin = GetAbsPoint(44, 103)
        End Sub

        ''' <summary>
        ''' Follows the same two-state pattern as TelviZa_2025. After that branch the logo is
        ''' always drawn on top.
        ''' </summary>
        Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            ' Base painting comes first so all labels and the logo are drawn over it.
            MyBase.OnPaint(e)
            e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12

            ' The test pattern lights both µ/m prefix pairs and the Δ label, so every segment this
            ' layout owns appears at once.
            If (Data Is Nothing) Then
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)

                e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ2)
                e.Graphics.DrawString("m", TextFont, ForeBrush, Posm2)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

                ' Passes -40 with 40 and True, the same scale and flag used for live data below.
                DrawBargraph(-40, 40, True, PosBar, e.Graphics)
                e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                DrawBigLCD("-888.8", PosBigLcd, e.Graphics)
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)

                e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)

                ' The logo is drawn after this call, outside the branch, so GrayOut does not act
                ' on it.
                GrayOut(e.Graphics)
            Else
                ' Range and unit strings are matched exactly; any value that matches none of them
                ' simply draws no prefix or unit.
                If (Data.Primary.Range = "M") Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If (Data.Primary.Range = "k") Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If (Data.Primary.Unit = "Ω") Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)

                If (Data.Beep = True) Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)

                If (Data.Primary.Unit = "Hz") Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                If (Data.Primary.Unit = "°C") Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If (Data.Primary.Unit = "°F") Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

                If (Data.Diode = True) Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)

                ' When the unit is not F, the µ and m prefixes go to the first pair of positions
                ' next to V and A.
                If (Not Data.Primary.Unit = "F") Then
                    If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                End If

                If (Data.Primary.Unit = "V") Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                If (Data.Primary.Unit = "A") Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                If (Data.Primary.Range = "n") Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                ' Capacitance prefixes go to the second pair so they sit next to the F label; the
                ' inner F test always holds inside this block.
                If (Data.Primary.Unit = "F") Then
                    If (Data.Primary.Range = "µ") Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ2)
                    If (Data.Primary.Range = "m") Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm2)

                    If (Data.Primary.Unit = "F") Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                End If

                If (Data.BargraphVisible = True) Then
                    ' Copied to a local so the clamp below does not touch Data.Bargraph.
                    Dim value As Integer = Data.Bargraph
                    ' Anything at or past either end is pushed one step beyond the ±40 scale: 55
                    ' or 40 becomes 41, -40 or -70 becomes -41, while 39 passes through unchanged.
                    If (value <= -40) Then value = -41
                    If (value >= 40) Then value = 41

                    DrawBargraph(value, 40, True, PosBar, e.Graphics)
                End If

                If (Data.AC = True) Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                If (Data.DC = True) Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)

                If (Data.Batt = True) Then
                    DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                End If

                ' An infinite value of either sign replaces the digits with "OL".
                If (Double.IsInfinity(Data.Primary.Value)) Then
                    DrawBigLCD("  OL ", PosBigLcd, e.Graphics)
                Else
                    ' Pads to four digits, e.g. RawValue 12 becomes "0012".
                    Dim sNum As String = Data.Primary.RawValue.ToString("0000", App.ICul)

                    If (Data.Primary.DecimalPos > 0) Then
                        ' The point is inserted first so the zero scan below can tell where the
                        ' integer part ends.
                        sNum = sNum.Insert(Data.Primary.DecimalPos, ".")
                        'remove leading zeros again
                        For i As Integer = 0 To sNum.Length - 2
                            ' Stops at the first non-zero character or at the zero just before the
                            ' point, then swaps the i characters before it for spaces. "00.12"
                            ' becomes " 0.12", "012.3" becomes " 12.3", and "1.234" stays
                            ' unchanged because i is 0. The bound Length - 2 keeps sNum(i + 1) in
                            ' range, and the length never changes.
                            If sNum(i) <> "0" OrElse sNum(i + 1) = "." Then
                                sNum = New String(" "c, i) & sNum.Substring(i)
                                Exit For
                            End If
                        Next
                    End If

                    ' The sign column is added after the zeros are blanked, so a negative "00.12"
                    ' is shown as "- 0.12" with the minus at the far left.
                    DrawBigLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & sNum, PosBigLcd, e.Graphics)
                End If
                ' Drawn unconditionally whenever data exists, matching the first control.
                e.Graphics.DrawString("RS232", TextFont, ForeBrush, PosRS232)
                If (Data.Hold = True) Then e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
                ' The REL flag is shown as "Δ" in this layout.
                If (Data.REL = True) Then e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
                If (Data.Auto = True) Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)

                If (Data.Max = True) Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If (Data.Min = True) Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
            End If

            ' Shadow pass: the same three strings are drawn one pixel right and down in the
            ' half-transparent background color.
            e.Graphics.DrawString("PeakT", LogoFont, LogoShadow, LogoPos1.X + 1, LogoPos1.Y + 1)
            e.Graphics.DrawString("ech", LogoFont, LogoShadow, LogoPos2.X + 1, LogoPos2.Y + 1)
            e.Graphics.DrawString("®", LogoRFont, LogoShadow, LogoPos3.X + 1, LogoPos3.Y + 1)

            ' The main pass comes after the shadow so the foreground text covers it, leaving a
            ' one-pixel shadow at the lower right.
            e.Graphics.DrawString("PeakT", LogoFont, LogoBrush, LogoPos1)
            e.Graphics.DrawString("ech", LogoFont, LogoBrush, LogoPos2)
            e.Graphics.DrawString("®", LogoRFont, LogoBrush, LogoPos3)
        End Sub

    End Class

End Namespace
