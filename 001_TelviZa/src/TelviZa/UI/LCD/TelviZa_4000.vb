Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports TelviZa.Devices

Namespace TelviZa.UI.LCD
    'PT40 All4

    ''' <summary>
    ''' Drawing on Lcd Delegate for PT4000
    ''' </summary>
    ''' <remarks></remarks>
    <ComVisible(False)> _
    Friend NotInheritable Class TelviZa_4000 : Inherits LcdBase
        ''' <summary>
        ''' One font object, created in the shared constructor, is used by every instance for all
        ''' text segments, so every label on this panel has the same family, size and style.
        ''' </summary>
        Private Shared ReadOnly TextFont As Font

        ''' <summary>
        ''' The five PosYLine constants are the row baselines, running top to bottom as 30, 41, 52,
        ''' 65 and 77. Every Point on a row takes its Y from the same constant, so moving a row
        ''' means changing only that constant.
        ''' </summary>
        Private Const PosYLine1 As Integer = 30
        Private Shared ReadOnly PosAuto As Point
        Private Shared ReadOnly PosAC As Point

        Private Const PosYLine2 As Integer = 41
        Private Shared ReadOnly PosCont As Point
        Private Shared ReadOnly Posµ As Point
        Private Shared ReadOnly Posn As Point
        Private Shared ReadOnly Posm As Point
        Private Shared ReadOnly PosV As Point
        Private Shared ReadOnly PosA As Point
        Private Shared ReadOnly PosF As Point

        Private Const PosYLine3 As Integer = 52
        Private Shared ReadOnly PosDiode As Point
        Private Shared ReadOnly PosDC As Point
        Private Shared ReadOnly PosMega As Point
        Private Shared ReadOnly Posk As Point
        Private Shared ReadOnly PosOhmega As Point
        Private Shared ReadOnly PosHz As Point


        Private Const PosYLine4 As Integer = 65
        Private Shared ReadOnly PosMinMax As Point
        Private Shared ReadOnly PosPercent As Point

        Private Const PosYLine5 As Integer = 77
        Private Shared ReadOnly PosRel As Point
        Private Shared ReadOnly PosK2 As Point
        Private Shared ReadOnly PosHz2 As Point

        ''' <summary>
        ''' PosLcd is the origin of the main digit field, in the top-left corner above the symbol
        ''' rows. PosLcd2 places the secondary digit field at (75, 96), below row 5 and toward the
        ''' right.
        ''' </summary>
        Private Shared ReadOnly PosLcd As Point
        Private Shared ReadOnly PosLcd2 As Point


#Region "Init Pos"
        ''' <summary>
        ''' Runs once before the first instance is used. Coordinates are unscaled pixels, unlike the
        ''' scaled layout of the 3440 panels, and each row shares one PosYLine value.
        ''' </summary>
        Shared Sub New()
            ' The size is given in GraphicsUnit.Point, so its height in pixels follows the DPI of
            ' the Graphics it is drawn on, while the segment positions are fixed pixels.
            TextFont = New Font(SystemFonts.DefaultFont.Name, 8, FontStyle.Regular, GraphicsUnit.Point)

            PosAuto = New Point(5, PosYLine1)
            PosAC = New Point(47, PosYLine1)

            PosCont = New Point(6, PosYLine2)
            Posµ = New Point(27, PosYLine2)
            Posn = New Point(44, PosYLine2)
            Posm = New Point(49, PosYLine2)
            PosV = New Point(59, PosYLine2)
            PosA = New Point(73, PosYLine2)
            PosF = New Point(90, PosYLine2)

            PosDiode = New Point(6, PosYLine3)
            PosDC = New Point(33, PosYLine3)
            PosMega = New Point(50, PosYLine3)
            Posk = New Point(64, PosYLine3)
            PosOhmega = New Point(76, PosYLine3)
            PosHz = New Point(88, PosYLine3)

            PosMinMax = New Point(7, PosYLine4)
            PosPercent = New Point(58, PosYLine4)

            PosRel = New Point(8, PosYLine5)
            PosK2 = New Point(31, PosYLine5)
            PosHz2 = New Point(59, PosYLine5)

            PosLcd = New Point(1, 1)
            PosLcd2 = New Point(75, 96)

        End Sub
#End Region

        ''' <summary>
        ''' Instances hold no state of their own. All layout is shared, and construction only chains
        ''' to LcdBase.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub


        ''' <summary>
        ''' The base paint runs first, and everything below is drawn over whatever it produced. Each
        ''' indicator is tested on its own, so any mix of flags can be lit in one pass.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)

            Try


                ' TextContrast accepts 0 to 12, so 12 is the highest gamma correction GDI+ allows.
                ' It is applied together with ClearType grid fitting to the small 8 pt labels.
                e.Graphics.TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                e.Graphics.TextContrast = 12
                ' With no data every segment is drawn, including "-8888.8" in both digit fields,
                ' and GrayOut then dims the whole display.
                If Data Is Nothing Then
                    'Line 1
                    e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                    e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)

                    'Line 2
                    DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                    e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                    e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                    e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                    e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                    e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)

                    'Line 3
                    DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                    e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                    e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                    e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                    e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)

                    'Line 4
                    e.Graphics.DrawString("Max-Min", TextFont, ForeBrush, PosMinMax)
                    ' This is the same text the live branch draws when Secondary.Unit is "%", so
                    ' the test pattern matches the real segment.
                    e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)


                    'Line 5
                    e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                    ' Only "k" is drawn at PosK2 here. "dBm" and "M", which share that point in
                    ' live mode, are not part of the test pattern.
                    e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)

                    'Lcd
                    DrawLCD("-8888.8", PosLcd, e.Graphics)
                    ' Each field gets seven characters here: a sign, five digit places and a
                    ' point. Live readings use the same width when a point is present and six
                    ' characters when it is not.
                    DrawSmallLCD("-8888.8", PosLcd2, e.Graphics)

                    GrayOut(e.Graphics)
                    ' Leaving here matters, because every test below reads a member of Data and
                    ' would fail on Nothing.
                    Exit Sub
                End If

                'Line 1
                If Data.Auto Then
                    ' Row 1 flags are independent, so AUTO and AC can be lit together or
                    ' separately.
                    e.Graphics.DrawString("AUTO", TextFont, ForeBrush, PosAuto)
                End If
                If Data.AC Then
                    e.Graphics.DrawString("AC", TextFont, ForeBrush, PosAC)
                End If

                'Line 2
                If Data.Beep Then
                    DrawSymbol(LcdSymbol.Continuity, PosCont, e.Graphics)
                End If
                ' Each range and unit has its own fixed segment, and a value not listed here
                ' lights no segment.
                If Data.Primary.Range = "µ" Then
                    ' The ranges are told apart by case. "m" lights the row 2 segment at Posm,
                    ' while "M" lights the row 3 segment at PosMega.
                    e.Graphics.DrawString("µ", TextFont, ForeBrush, Posµ)
                End If
                If Data.Primary.Range = "n" Then
                    e.Graphics.DrawString("n", TextFont, ForeBrush, Posn)
                End If
                If Data.Primary.Range = "m" Then
                    e.Graphics.DrawString("m", TextFont, ForeBrush, Posm)
                End If
                If Data.Primary.Unit = "V" Then
                    e.Graphics.DrawString("V", TextFont, ForeBrush, PosV)
                End If
                If Data.Primary.Unit = "A" Then
                    e.Graphics.DrawString("A", TextFont, ForeBrush, PosA)
                End If
                If Data.Primary.Unit = "F" Then
                    e.Graphics.DrawString("F", TextFont, ForeBrush, PosF)
                End If

                'Line 3
                If Data.Diode Then
                    DrawSymbol(LcdSymbol.Diode, PosDiode, e.Graphics)
                End If
                If Data.DC Then
                    e.Graphics.DrawString("DC", TextFont, ForeBrush, PosDC)
                End If
                If Data.Primary.Range = "M" Then
                    e.Graphics.DrawString("M", TextFont, ForeBrush, PosMega)
                End If
                If Data.Primary.Range = "k" Then
                    e.Graphics.DrawString("k", TextFont, ForeBrush, Posk)
                End If
                If Data.Primary.Unit = "Ω" Then
                    e.Graphics.DrawString("Ω", TextFont, ForeBrush, PosOhmega)
                End If
                If Data.Primary.Unit = "Hz" Then
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz)
                End If

                'Line 4
                If Data.Max And Data.Min Then
                    ' Only one label is drawn at PosMinMax, chosen by priority: both Max and Min,
                    ' then Min, then Max, then Avg. For example, Min and Avg both set shows "Min",
                    ' and Avg appears only when neither Max nor Min is set.
                    e.Graphics.DrawString("Max-Min", TextFont, ForeBrush, PosMinMax)
                ElseIf Data.Min Then
                    e.Graphics.DrawString("Min", TextFont, ForeBrush, PosMinMax)
                ElseIf Data.Max Then
                    e.Graphics.DrawString("Max", TextFont, ForeBrush, PosMinMax)
                ElseIf Data.Avg Then
                    e.Graphics.DrawString("Avg", TextFont, ForeBrush, PosMinMax)
                End If
                ' Although it sits on row 4, this segment follows the secondary reading's unit,
                ' not the primary one.
                If Data.Secondary.Unit = "%" Then
                    e.Graphics.DrawString("П%", TextFont, ForeBrush, PosPercent)
                End If

                'Line 5
                If Data.REL Then
                    e.Graphics.DrawString("REL", TextFont, ForeBrush, PosRel)
                End If
                ' k, dBm and M share PosK2, so if more than one matches they print on top of each
                ' other.
                If Data.Secondary.Range = "k" Then
                    e.Graphics.DrawString("k", TextFont, ForeBrush, PosK2)
                End If
                If Data.Secondary.Unit = "dBm" Then
                    e.Graphics.DrawString("dBm", TextFont, ForeBrush, PosK2)
                End If
                If Data.Secondary.Range = "M" Then
                    e.Graphics.DrawString("M", TextFont, ForeBrush, PosK2)
                End If
                If Data.Secondary.Unit = "Hz" Then
                    e.Graphics.DrawString("Hz", TextFont, ForeBrush, PosHz2)
                End If

                'Main Screen
                If Double.IsPositiveInfinity(Data.Primary.Value) Then
                    ' Positive infinity shows OL and negative infinity shows UL, on both displays.
                    DrawLCD("  OL  ", PosLcd, e.Graphics)
                ElseIf Double.IsNegativeInfinity(Data.Primary.Value) Then
                    ' The six-character strings pad OL and UL with spaces on both sides, so they
                    ' sit roughly centred in the field.
                    DrawLCD("  UL  ", PosLcd, e.Graphics)
                Else
                    'Max: 19999
                    Dim NumberValue As String = Data.Primary.RawValue.ToString("00000", App.ICul)

                    ' DecimalPos counts digits from the left of the padded string. For example,
                    ' "00123" with DecimalPos 2 becomes "00.123", and 0 or less leaves the string
                    ' without a point. A position past the end makes Insert throw, which lands in
                    ' the Catch below.
                    If Data.Primary.DecimalPos > 0 Then
                        NumberValue = NumberValue.Insert(Data.Primary.DecimalPos, ".")
                    End If
                    ' The sign comes from Value, not from the raw digits. A leading space keeps
                    ' positive readings in the same columns.
                    DrawLCD(If(Data.Primary.Value = Double.NegativeInfinity OrElse Data.Primary.Value < 0, "-", " ") & NumberValue, PosLcd, e.Graphics)
                End If

                'small Sec display
                If Data.Secondary.IsSet Then
                    ' When the secondary reading is not set, nothing is drawn here and the small
                    ' field stays blank.
                    If Double.IsPositiveInfinity(Data.Secondary.Value) Then
                        DrawSmallLCD("  OL  ", PosLcd2, e.Graphics)
                    ElseIf Double.IsNegativeInfinity(Data.Secondary.Value) Then
                        DrawSmallLCD("  UL  ", PosLcd2, e.Graphics)
                    Else
                        'Max: 19999
                        Dim NumberValue As String = "00000" & Data.Secondary.Value.ToString(App.ICul).TrimStart("-"c)
                        ' Only the rightmost five characters are kept, or six when a point is
                        ' present. For example, -12.5 becomes "0000012.5" and is cut to "0012.5".
                        ' 50 becomes "00050". 123456 is cut to "23456".
                        NumberValue = NumberValue.Substring(NumberValue.Length - If(NumberValue.Contains("."), 6, 5))

                        ' Zero and positive values get a leading space. This keeps the digits in
                        ' the same columns as negative readings, which get "-" instead.
                        If Data.Secondary.Value < 0 Then
                            NumberValue = "-" & NumberValue
                        Else
                            NumberValue = " " & NumberValue
                        End If
                        ' The result is six characters with no point or seven with one, the same
                        ' width as the test pattern.
                        DrawSmallLCD(NumberValue, PosLcd2, e.Graphics)
                    End If
                End If
            Catch Exp As Exception
                ' Exceptions are not rethrown. Painting stops where it failed, leaving a partial
                ' display, and Debugger.Break signals an attached debugger.
                If Debugger.IsAttached Then Debugger.Break()
            End Try
        End Sub

    End Class

End Namespace
