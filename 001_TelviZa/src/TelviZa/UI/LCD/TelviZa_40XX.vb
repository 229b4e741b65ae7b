' Paints the LCD panels of two multimeter models, each a sealed control that derives from LcdBase,
' overrides OnPaint and reads the Data member. When Data is Nothing, every label and an all-eights
' reading are drawn and then passed to GrayOut; otherwise each indicator is drawn only when the
' matching flag, unit or range in Data selects it. Glyph positions are fixed shared points on a
' 14-pixel column grid, and each class loads its font once in its shared constructor. The 4075
' panel rounds its primary reading by magnitude and may add a secondary reading, while the 4090
' panel builds its reading from a raw integer and a decimal position and adds a bar graph.
Option Strict On
Imports System.Runtime.InteropServices

Namespace TelviZa.UI.LCD
    ''' <summary>
    ''' TelviZa 4075: the primary reading is rounded by magnitude, the secondary reading is
    ''' optional, and there is no bar graph.
    ''' </summary>
    <ComVisible(False)>
    Friend NotInheritable Class TelviZa_4075
        Inherits LcdBase
        ''' <summary>
        ''' Shared by all instances and assigned only in the shared constructor, so every paint
        ''' reuses the one font object.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font
        ''' <summary>
        ''' Each row has its own Y constant, and the X of each label is 18 plus a column index times
        ''' 14, so column 2 starts at 46 and column 8 at 130.
        ''' </summary>
        Private Const PosYLine1 As Integer = 30
        Private Shared ReadOnly PosAC As New Point(18 + 2 * 14, PosYLine1)
        Private Shared ReadOnly PosDegreeC As New Point(18 + 3 * 14, PosYLine1)
        Private Shared ReadOnly PosDegreeF As New Point(18 + 4 * 14, PosYLine1)
        Private Const PosYLine2 As Integer = 41
        Private Shared ReadOnly PosCont As New Point(18 + 2 * 14, PosYLine2)
        Private Shared ReadOnly Posµ As New Point(18 + 3 * 14, PosYLine2)
        Private Shared ReadOnly Posn As New Point(18 + 4 * 14, PosYLine2)
        Private Shared ReadOnly Posm As New Point(18 + 5 * 14, PosYLine2)
        Private Shared ReadOnly PosV As New Point(18 + 6 * 14, PosYLine2)
        Private Shared ReadOnly PosA As New Point(18 + 7 * 14, PosYLine2)
        Private Shared ReadOnly PosF As New Point(18 + 8 * 14, PosYLine2)
        Private Const PosYLine3 As Integer = 52
        ''' <summary>
        ''' Sits one pixel left of column 2, at X 45, unlike the text labels in that column.
        ''' </summary>
        Private Shared ReadOnly PosDiode As New Point(18 + 2 * 14 - 1, PosYLine3)
        Private Shared ReadOnly PosDC As New Point(18 + 3 * 14, PosYLine3)
        Private Shared ReadOnly PosMega As New Point(18 + 4 * 14, PosYLine3)
        Private Shared ReadOnly Posk As New Point(18 + 5 * 14, PosYLine3)
        Private Shared ReadOnly PosOhmega As New Point(18 + 6 * 14, PosYLine3)
        Private Shared ReadOnly PosHz As New Point(18 + 7 * 14, PosYLine3)
        Private Const PosYLine4 As Integer = 65
        Private Shared ReadOnly PosTC As New Point(18 + 2 * 14, PosYLine4)
        ''' <summary>
        ''' Shifted two pixels right of column 3, at X 62.
        ''' </summary>
        Private Shared ReadOnly PosPercent As New Point(18 + 3 * 14 + 2, PosYLine4)
        Private Const PosYLine5 As Integer = 77
        Private Shared ReadOnly PosRtd As New Point(18 + 2 * 14, PosYLine5)
        Private Shared ReadOnly Pos385 As New Point(18 + 3 * 14, PosYLine5)
        Private Shared ReadOnly PosK2 As New Point(18 + 4 * 14 - 1, PosYLine5)
        Private Shared ReadOnly PosHz2 As New Point(18 + 5 * 14, PosYLine5)
        ''' <summary>
        ''' As on the TelviZa 4000 panel, the reading stands above the indicators and the secondary
        ''' reading below them.
        ''' </summary>
        Private Shared ReadOnly PosLcd As New Point(44, 2)
        ''' <summary>
        ''' Origin of the secondary reading, placed below the last indicator row at Y 77.
        ''' </summary>
        Private Shared ReadOnly PosLcd2 As New Point(89, 96)
        ''' <summary>
        ''' Runs once before the first instance is used. The labels fit the 14-pixel grid.
        ''' </summary>
        Shared Sub New()
            TextFont = GetFont(20)
        End Sub
        ''' <summary>
        ''' The base class paints first and everything here is drawn over it, inside one Try so that
        ''' no exception from formatting or drawing leaves OnPaint.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Try
                ' Both text settings are made before any DrawString, since they only affect text
                ' drawn afterwards on this Graphics.
                e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
                e.Graphics.TextContrast = 12
                ' With no data, every label and "-8888.8" in both reading areas are drawn, and
                ' GrayOut is called only after the last of them.
                If Data Is Nothing Then
                    e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                    e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                    e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                    DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                    e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                    e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                    e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                    DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                    e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                    e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                    e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                    e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                    e.Graphics.DrawString("TC", TextFont, ForeBrush, PosTC)
                    e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
                    e.Graphics.DrawString("RTD", TextFont, ForeBrush, PosRtd)
                    e.Graphics.DrawString("385", TextFont, ForeBrush, Pos385)
                    e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)
                    DrawLCD("-8888.8", PosLcd, e.Graphics)
                    DrawSmallLCD("-8888.8", PosLcd2, e.Graphics)
                    GrayOut(e.Graphics)
                Else
                    ' Each indicator is tested on its own, so several can be lit at once; units
                    ' and ranges are compared as exact, case-sensitive strings, so "v" or "V "
                    ' lights nothing.
                    If Data.AC Then e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                    If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                    If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
                    If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                    ' Range holds the prefix of the primary reading; only µ, n, m, M and k have a
                    ' label on this panel, and any other prefix leaves the value without one.
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                    If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    If Data.Primary.Unit = "F" Then e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                    If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                    If Data.DC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                    If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                    If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                    If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                    If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                    ' TC is lit for any unit starting with a degree sign, so it appears together
                    ' with either °C or °F.
                    If Data.Primary.Unit.StartsWith("°") Then e.Graphics.DrawString("TC", TextFont, ForeBrush, PosTC)
                    ' These two indicators follow the secondary unit and are tested even when the
                    ' secondary reading is not set.
                    If Data.Secondary.Unit = "%" Then e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
                    If Data.Secondary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)

                    ' Positive infinity is shown as OL and negative infinity as UL instead of
                    ' digits.
                    If Double.IsPositiveInfinity(Data.Primary.Value) Then
                        DrawLCD("  OL  ", PosLcd, e.Graphics)
                    ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
                        DrawLCD("  UL  ", PosLcd, e.Graphics)
                    Else
                        Dim decimals As Integer
                        Dim absValue = Math.Abs(Data.Primary.Value)
                        ' Select Case ranges are inclusive and the first match wins, so a boundary
                        ' value such as 10 takes the lower band's 4 decimals. Each step up in
                        ' magnitude gives one decimal less, keeping five digits in all.
                        Select Case absValue
                            Case 0 To 10 : decimals = 4
                            Case 10 To 100 : decimals = 3
                            Case 100 To 1000 : decimals = 2
                            Case 1000 To 10000 : decimals = 1
                            Case 10000 To 100000 : decimals = 0
                            ' NaN fails every range test and, like magnitudes above 100000,
                            ' reaches this throw, which the Catch below turns into an unfinished
                            ' paint.
                            Case Else : Throw New App.DeveloperOutOfCoffeeException("P7075 LCD: Unknown data to display!")
                        End Select
                        ' Five zero placeholders pad the integer part and up to four optional
                        ' decimals follow with trailing zeros dropped; 123.456 with 2 decimals
                        ' gives "00123.46", and 12.5 with 3 gives "00012.5".
                        Dim txt = String.Format(App.ICul, "{0:00000.####}", Math.Round(absValue, decimals))
                        ' Keeping the last six characters when there is a point, or five without
                        ' one, leaves the digits plus zero padding: "00123.46" becomes "123.46",
                        ' "00012.5" becomes "0012.5", and 7 becomes "00007".
                        txt = txt.Substring(txt.Length - If(txt.Contains("."), 6, 5)) ' Max. 6 Chars
                        ' The sign comes from the unrounded value and a space stands in for plus,
                        ' so the width stays fixed; -0.00001 rounds to zero and still shows
                        ' "-00000".
                        txt = If(Data.Primary.Value < 0, "-" & txt, " " & txt)
                        DrawLCD(txt, PosLcd, e.Graphics)
                    End If
                    ' The secondary area is drawn only when IsSet is true; otherwise it stays
                    ' empty.
                    If Data.Secondary.IsSet Then
                        If Double.IsPositiveInfinity(Data.Secondary.Value) Then
                            DrawLCD("  OL  ", PosLcd2, e.Graphics)
                        ElseIf Double.IsNegativeInfinity(Data.Secondary.Value) Then
                            DrawLCD("  UL  ", PosLcd2, e.Graphics)
                        Else
                            ' The minus sign is re-added below. The value is rounded to the
                            ' decimals that fit beside its integer part in five digits, and five
                            ' zeros are prepended so short values fill the field; 50.25 gives
                            ' "0000050.25", cut to "050.25", and 12.34567 gives "12.346".
                            Dim absSecondary = Math.Abs(Data.Secondary.Value)
                            ' Floor of Log10 is the count of integer digits minus one; Max with 1
                            ' keeps values below 1 at four decimals and avoids Log10 of zero, and
                            ' Max with 0 keeps the decimal count from going negative, which
                            ' Math.Round would reject, for values of 100000 and above.
                            Dim txt = "00000" & Math.Round(absSecondary, Math.Max(0, 4 - CInt(Math.Floor(Math.Log10(Math.Max(absSecondary, 1)))))).ToString("0.####", App.ICul)
                            ' A value below 1 such as 0.5 gives "000000.5", cut to "0000.5".
                            txt = txt.Substring(txt.Length - If(txt.Contains("."), 6, 5)) ' Max. 6 Chars
                            ' As for the primary reading, the sign is taken from the unrounded
                            ' value and a space keeps the sign column when it is not negative.
                            txt = If(Data.Secondary.Value < 0, "-" & txt, " " & txt)
                            DrawSmallLCD(txt, PosLcd2, e.Graphics)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception ends this paint, and indicators and readings not drawn yet stay
                ' blank. An attached debugger is signalled.
                If Debugger.IsAttached Then Debugger.Break()
            End Try
        End Sub
    End Class

    ''' <summary> TelviZa 4090 (LCD 40XX) </summary>
    <ComVisible(False)>
    Friend NotInheritable Class TelviZa_4090
        Inherits LcdBase
        ''' <summary>
        ''' Loaded once by the shared constructor, at size 18 against the 4075 panel's 20.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font
        ''' <summary>
        ''' Labels sit at plain multiples of 14 pixels with no offset, so column 5 is at X 70; the
        ''' six rows are 7 to 9 pixels apart.
        ''' </summary>
        Private Const PosYLine1 As Integer = 26
        ''' <summary>
        ''' USB is at a fixed X of 26 rather than on the column grid.
        ''' </summary>
        Private Shared ReadOnly PosUSB As New Point(26, PosYLine1)
        Private Shared ReadOnly PosAuto As New Point(14 * 5, PosYLine1)
        Private Shared ReadOnly PosManu As New Point(14 * 6, PosYLine1)
        Private Shared ReadOnly PosHold As New Point(14 * 7, PosYLine1)
        Private Shared ReadOnly PosRel As New Point(14 * 8, PosYLine1)
        Private Shared ReadOnly PosMax As New Point(14 * 9, PosYLine1)
        Private Shared ReadOnly PosMin As New Point(14 * 10, PosYLine1)
        Private Shared ReadOnly PosPMax As New Point(14 * 11, PosYLine1)
        Private Shared ReadOnly PosPMin As New Point(14 * 12, PosYLine1)
        ''' <summary>
        ''' The diode and continuity symbols share the first row with the mode labels, in columns 2
        ''' and 3 to the left of AUTO.
        ''' </summary>
        Private Shared ReadOnly PosDiode As New Point(14 * 2, PosYLine1)
        Private Shared ReadOnly PosCont As New Point(14 * 3, PosYLine1)

        Private Const PosYLine2 As Integer = 35
        ''' <summary>
        ''' This single position shows either "AC+DC" or "AC", depending on the coupling flags.
        ''' </summary>
        Private Shared ReadOnly PosACpDC As New Point(14 * 2, PosYLine2)
        Private Shared ReadOnly PosTRMS As New Point(14 * 3, PosYLine2)
        Private Shared ReadOnly PosµH As New Point(14 * 4, PosYLine2)
        Private Shared ReadOnly PosmH As New Point(14 * 5, PosYLine2)
        Private Shared ReadOnly PosH As New Point(14 * 6, PosYLine2)

        Private Const PosYLine3 As Integer = 42
        Private Shared ReadOnly PosDC As New Point(14 * 2, PosYLine3)
        Private Shared ReadOnly PosPercent As New Point(14 * 3, PosYLine3)
        Private Shared ReadOnly PosDegreeC As New Point(14 * 4, PosYLine3)
        Private Shared ReadOnly PosDegreeF As New Point(14 * 5, PosYLine3)

        Private Const PosYLine4 As Integer = 49
        ''' <summary>
        ''' hFE starts in column 1, further left than any other label in its row.
        ''' </summary>
        Private Shared ReadOnly PoshFE As New Point(14, PosYLine4)
        Private Shared ReadOnly PosnF As New Point(14 * 4, PosYLine4)
        Private Shared ReadOnly PosµF As New Point(14 * 5, PosYLine4)
        Private Shared ReadOnly PosmF As New Point(14 * 6, PosYLine4)
        Private Shared ReadOnly PosF As New Point(14 * 7, PosYLine4)

        Private Const PosYLine5 As Integer = 57
        ''' <summary>
        ''' These µ and m prefixes belong to current and voltage; capacitance has its own prefix
        ''' positions on the row above.
        ''' </summary>
        Private Shared ReadOnly PosµAV As New Point(14 * 4, PosYLine5)
        Private Shared ReadOnly PosmAV As New Point(14 * 5, PosYLine5)
        ''' <summary>
        ''' A and V are nudged two pixels left and one pixel right of their columns.
        ''' </summary>
        Private Shared ReadOnly PosA As New Point(14 * 6 - 2, PosYLine5)
        Private Shared ReadOnly PosV As New Point(14 * 7 + 1, PosYLine5)

        Private Const PosYLine6 As Integer = 65
        ''' <summary>
        ''' Half a column, 7 pixels, right of column 2.
        ''' </summary>
        Private Shared ReadOnly PosBatt As New Point(14 * 2 + 7, PosYLine6)
        Private Shared ReadOnly PosMega As New Point(14 * 4, PosYLine6)
        Private Shared ReadOnly Posk As New Point(14 * 5, PosYLine6)
        Private Shared ReadOnly PosOhmega As New Point(14 * 6, PosYLine6)
        Private Shared ReadOnly PosHz As New Point(14 * 7, PosYLine6)

        ''' <summary>
        ''' The reading stands above the indicators and the bar graph below them.
        ''' </summary>
        Private Shared ReadOnly PosLcd As New Point(56, 0)
        ''' <summary>
        ''' Bar graph origin, below the last indicator row at Y 65.
        ''' </summary>
        Private Shared ReadOnly PosBar As New Point(10, 76)
        ''' <summary>
        ''' Runs once before the first instance is used. The labels fit the 14-pixel grid.
        ''' </summary>
        Shared Sub New()
            TextFont = GetFont(18)
        End Sub
        ''' <summary>
        ''' Unlike the 4075 panel this OnPaint has no Try, so any exception from formatting or
        ''' drawing leaves the method.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
            e.Graphics.TextContrast = 12
            ' No data selects the full test pattern, including a bar graph drawn with -24 and True
            ' where live painting passes Data.Bargraph and False.
            If Data Is Nothing Then
                e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
                e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                e.Graphics.DrawString("MANU", TextFont, ForeBrush, PosManu)
                e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
                e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                e.Graphics.DrawString("Pmax", TextFont, ForeBrush, PosPMax)
                e.Graphics.DrawString("Pmin", TextFont, ForeBrush, PosPMin)
                DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)

                e.Graphics.DrawString("AC+DC", TextFont, ForeBrush, PosACpDC)
                e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
                e.Graphics.DrawString("µH", TextFont, ForeBrush, PosµH)
                e.Graphics.DrawString("mH", TextFont, ForeBrush, PosmH)
                e.Graphics.DrawString("H", TextFont, ForeBrush, PosH)

                e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

                e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
                e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

                e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)

                DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                DrawLCD("-8888.8", PosLcd, e.Graphics)
                DrawBargraph(-8 * 3, 8 * 3, True, PosBar, e.Graphics)
                GrayOut(e.Graphics)
            Else
                ' USB is drawn whenever data exist, with no flag deciding it.
                e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
                ' AUTO and MANU are exclusive, so exactly one of them is drawn on each paint.
                If Data.Auto Then e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto) Else e.Graphics.DrawString("MANU", TextFont, ForeBrush, PosManu)
                If Data.Hold Then e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
                If Data.REL Then e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                If Data.Max Then e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)
                If Data.Min Then e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
                If Data.Diode Then DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                If Data.Beep Then DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)

                ' Both coupling flags give "AC+DC", AC alone gives "AC" in the same place, DC
                ' alone gives "DC" on the row below, and neither flag leaves both places empty.
                If Data.DC And Data.AC Then
                    e.Graphics.DrawString("AC+DC", TextFont, ForeBrush, PosACpDC)
                ElseIf Data.AC Then
                    e.Graphics.DrawString("AC", TextFont, ForeBrush, PosACpDC)
                End If
                If Data.TRMS Then e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
                If Data.DC And Not Data.AC Then e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)

                If Data.Primary.Unit = "%" Then e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)
                If Data.Primary.Unit = "°C" Then e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
                If Data.Primary.Unit = "°F" Then e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)

                If Data.Primary.Unit = "hFE" Then e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
                ' F is drawn for every capacitance reading, while its prefix shows only for n, µ
                ' or m, so a reading in plain farads shows F alone.
                If Data.Primary.Unit = "F" Then
                    If Data.Primary.Range = "n" Then e.Graphics.DrawString("n", TextFont, ForeBrush, PosnF)
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµF)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmF)
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                End If

                ' The µ and m prefixes on row 5 are drawn only for amps or volts, even when
                ' another unit carries the same range.
                If Data.Primary.Unit = "A" OrElse Data.Primary.Unit = "V" Then
                    If Data.Primary.Range = "µ" Then e.Graphics.DrawString("µ", TextFont, ForeBrush, PosµAV)
                    If Data.Primary.Range = "m" Then e.Graphics.DrawString("m", TextFont, ForeBrush, PosmAV)
                    If Data.Primary.Unit = "A" Then e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    If Data.Primary.Unit = "V" Then e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                End If

                If Data.Batt Then DrawSymbol(LcdSymbol.Battery, PosBatt, e.Graphics)
                ' M and k are drawn for any unit with that range, not only for Ω.
                If Data.Primary.Range = "M" Then e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                If Data.Primary.Range = "k" Then e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                If Data.Primary.Unit = "Ω" Then e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                If Data.Primary.Unit = "Hz" Then e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                If Double.IsPositiveInfinity(Data.Primary.Value) Then
                    DrawLCD("  OL  ", PosLcd, e.Graphics)
                ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
                    DrawLCD("  UL  ", PosLcd, e.Graphics)
                Else
                    ' RawValue is padded to at least five digits, so 123 becomes "00123".
                    Dim txt = Data.Primary.RawValue.ToString("00000", App.ICul)
                    ' With DecimalPos 0 no point is inserted and no zeros are blanked, so 123 is
                    ' shown as "00123".
                    If Data.Primary.DecimalPos > 0 Then
                        ' DecimalPos counts digits from the left and must not exceed the text
                        ' length or Insert throws; 123 with DecimalPos 3 gives "001.23".
                        txt = txt.Insert(Data.Primary.DecimalPos, ".")
                        ' Entferne führende Nullen 0..5 Stellen
                        For i As Integer = 0 To txt.Length - 2
                            ' Leading zeros become spaces up to the first nonzero digit or the
                            ' zero just before the point, so "001.23" becomes "  1.23" and
                            ' "00.005" becomes " 0.005" with the width unchanged.
                            If txt(i) <> "0" OrElse txt(i + 1) = "." Then
                                txt = New String(" "c, i) & txt.Substring(i)
                                Exit For
                            End If
                        Next
                    End If
                    ' A negative value gets a leading minus and any other a space, so the text
                    ' passed to DrawLCD always starts with one sign character.
                    DrawLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & txt, PosLcd, e.Graphics)
                End If
                ' The bar graph is drawn only when BargraphVisible is set, with Data.Bargraph in
                ' place of the test pattern's -24 and the same 24 as second argument.
                If Data.BargraphVisible Then DrawBargraph(Data.Bargraph, 8 * 3, False, PosBar, e.Graphics)
            End If
        End Sub
    End Class
End Namespace
