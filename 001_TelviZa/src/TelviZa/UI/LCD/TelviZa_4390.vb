' Draws a meter's LCD face, made of mode texts, unit prefixes and units, symbols, four signed
' digits and a bar graph, onto the control's Graphics in OnPaint. The shared constructor computes
' every position once per type. OnPaint reads only these positions and the Data snapshot. With no
' data, OnPaint draws every segment plus a fixed digit pattern and a bar, then calls GrayOut. With
' data, it lights each segment only when its flag or unit string matches, then formats the primary
' reading into the digit field.
Imports System.Drawing.Text

Namespace TelviZa.UI.LCD
	<System.Runtime.InteropServices.ComVisible(False)> _
Friend NotInheritable Class TelviZa_4390
	Inherits LcdBase

	Private Shared ReadOnly TextFont As Font
	''' <summary>
	''' Passed as the first GetRelPoint argument for every top-row indicator, so this one constant
	''' sets that row's height.
	''' </summary>
	Private Const PosYLine1 As Int32 = 6

	Private Shared ReadOnly PosAuto As Point,
		PosRel As Point,
		PosDegreeC As Point,
		PosDegreeF As Point,
		PosPercent As Point,
		PosMega As Point,
		Posk As Point,
		PosOhmega As Point,
		PosHz As Point,
		Posm As Point,
		Posµ As Point,
		PosA As Point,
		PosV As Point,
		Posn As Point,
		PosF As Point,
		PoshFE As Point,
		PosMin As Point,
		PosMax As Point
	''' <summary>
	''' The same role as PosYLine1, for the second row. It is used by TRMS, DC/AC, hold, the three
	''' symbols and USB.
	''' </summary>
	Private Const PosYLine2 As Int32 = 18
	Private Shared ReadOnly PosTRMS As Point,
		PosDiode As Point,
		PosCont As Point,
		PosHold As Point,
		PosBatt As Point,
		PosBigLcd As Point,
		PosUSB As Point,
		PosDC As Point,
		PosAC As Point,
		PosBar As Point

	''' <summary>
	''' Runs once per type before first use. The modes run along the two top lines, the digits and
	''' the units below them and the bar graph along the bottom.
	''' </summary>
	Shared Sub New()
		TextFont = GetFont(24)

		PosAuto = GetRelPoint(PosYLine1, 6, 138)
		PosRel = GetRelPoint(PosYLine1, 38, 138)
		PosMin = GetRelPoint(PosYLine1, 150, 138)
		PosMax = GetRelPoint(PosYLine1, 174, 138)
		PoshFE = GetRelPoint(PosYLine1, 200, 138)

		PosTRMS = GetRelPoint(PosYLine2, 6, 138)
		PosDC = GetRelPoint(PosYLine2, 40, 138)
		PosAC = GetRelPoint(PosYLine2, 58, 138)
		PosHold = GetRelPoint(PosYLine2, 80, 138)
		' Diode, continuity and battery take 92 rather than 138 as the last GetRelPoint argument.
		' They are drawn by DrawSymbol, not DrawString.
		PosDiode = GetRelPoint(PosYLine2, 87, 92)
		PosCont = GetRelPoint(PosYLine2, 109, 92)
		PosBatt = GetRelPoint(PosYLine2, 131, 92)
		PosUSB = GetRelPoint(PosYLine2, 208, 138)

		' Unit prefixes (n, µ, m, M, k) share y 48, base units y 62, and °C/°F/% y 76. A reading
		' such as kΩ therefore lights a prefix above its unit.
		PosBigLcd = GetAbsPoint(2, 40)

		Posn = GetAbsPoint(150, 48)
		Posµ = GetAbsPoint(160, 48)
		Posm = GetAbsPoint(170, 48)
		PosMega = GetAbsPoint(182, 48)
		Posk = GetAbsPoint(194, 48)
		PosV = GetAbsPoint(150, 62)
		PosA = GetAbsPoint(162, 62)
		PosF = GetAbsPoint(174, 62)
		PosOhmega = GetAbsPoint(186, 62)
		PosHz = GetAbsPoint(200, 62)
		PosDegreeC = GetAbsPoint(150, 76)
		PosDegreeF = GetAbsPoint(168, 76)
		PosPercent = GetAbsPoint(186, 76)

		PosBar = GetAbsPoint(3, 84)
	End Sub

	Public Sub New()
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		MyBase.OnPaint(e)

		' Set before either branch draws, so the blank face and the live face use the same text
		' rendering. 12 is the top of GDI+'s 0–12 contrast range.
		e.Graphics.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
		e.Graphics.TextContrast = 12

		' With no reading yet, every segment is drawn, including the "-888.8" digits and a -61
		' bar, before GrayOut is applied to the whole face.
		If Data Is Nothing Then
			e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
			e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
			e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
			e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
			e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)

			e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
			e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
			e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
			e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
			e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
			e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
			e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
			e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
			e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
			e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
			e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)
			e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
			e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)

			e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
			DrawSymbol(LcdBase.LcdSymbol.Diode, PosDiode, e.Graphics)
			DrawSymbol(LcdBase.LcdSymbol.Continuity, PosCont, e.Graphics)
			e.Graphics.DrawString("H", TextFont, ForeBrush, PosHold)
			DrawSymbol(LcdBase.LcdSymbol.Battery, PosBatt, e.Graphics)

			e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
			e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
			e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)

			DrawVeryBigLCD("-888.8", PosBigLcd, e.Graphics)
			DrawBargraph(-61, 60, False, PosBar, e.Graphics)
			GrayOut(e.Graphics)
			Exit Sub
		End If

		' Each indicator is an independent If, so any mix of flags can light at once, and nothing
		' here clears a segment another check drew.
		If Data.Auto Then _
			e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
		If Data.REL Then _
			e.Graphics.DrawString("Δ", TextFont, ForeBrush, PosRel)
		' Prefix and unit are matched separately: Range holds the prefix letter and Unit the base
		' unit. A reading in kΩ needs Range "k" and Unit "Ω". A string that matches none of these
		' lights no unit.
		If Data.Primary.Unit = "°C" Then _
			e.Graphics.DrawString("°C", TextFont, ForeBrush, PosDegreeC)
		If Data.Primary.Unit = "°F" Then _
			e.Graphics.DrawString("°F", TextFont, ForeBrush, PosDegreeF)
		If Data.Primary.Unit = "%" Then _
			e.Graphics.DrawString("%", TextFont, ForeBrush, PosPercent)

		If Data.Primary.Range = "M" Then _
			e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
		If Data.Primary.Range = "k" Then _
			e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
		If Data.Primary.Unit = "Ω" Then _
			e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
		If Data.Primary.Unit = "Hz" Then _
			e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
		If Data.Primary.Range = "m" Then _
			e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
		If Data.Primary.Range = "µ" Then _
			e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
		If Data.Primary.Unit = "A" Then _
			e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
		If Data.Primary.Unit = "V" Then _
			e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
		If Data.Primary.Range = "n" Then _
			e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
		If Data.Primary.Unit = "F" Then _
			e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
		If Data.Primary.Unit = "hFE" Then _
			e.Graphics.DrawString("hFE", TextFont, ForeBrush, PoshFE)

		If Data.Min Then _
			e.Graphics.DrawString("MIN", TextFont, ForeBrush, PosMin)
		If Data.Max Then _
			e.Graphics.DrawString("MAX", TextFont, ForeBrush, PosMax)

		If Data.TRMS Then _
			e.Graphics.DrawString("TRMS", TextFont, ForeBrush, PosTRMS)
		If Data.Diode Then _
			DrawSymbol(LcdBase.LcdSymbol.Diode, PosDiode, e.Graphics)
		If Data.Beep Then _
			DrawSymbol(LcdBase.LcdSymbol.Continuity, PosCont, e.Graphics)
		If Data.Hold Then _
			e.Graphics.DrawString("HOLD", TextFont, ForeBrush, PosHold)
		If Data.Batt Then _
			DrawSymbol(LcdBase.LcdSymbol.Battery, PosBatt, e.Graphics)

		' Drawn on every paint with data, independent of any Data flag.
		e.Graphics.DrawString("USB", TextFont, ForeBrush, PosUSB)
		If Data.DC Then _
			e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
		If Data.AC Then _
			e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)

		' An infinite primary value shows "OL" instead of digits.
		If Double.IsInfinity(Data.Primary.Value) Then
			DrawVeryBigLCD("  OL ", PosBigLcd, e.Graphics)
		Else
			' RawValue is zero-padded to four digits, and the point is inserted after DecimalPos
			' characters. For example, RawValue 1234 with DecimalPos 2 gives "12.34", a negative
			' Value makes it "-12.34", and RawValue 5 with DecimalPos 0 shows " 0005".
			Dim Value As String = Data.Primary.RawValue.ToString("0000", ICul)
			If (Data.Primary.DecimalPos > 0) Then Value = Value.Insert(Data.Primary.DecimalPos, ".")
			DrawVeryBigLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & Value, PosBigLcd, e.Graphics)
		End If

		' The bar is drawn only when the reading reports it visible, with the same second
		' argument, 60, as the blank face.
		If Data.BargraphVisible Then _
			DrawBargraph(Data.Bargraph, 60, False, PosBar, e.Graphics)
	End Sub
End Class
End Namespace
