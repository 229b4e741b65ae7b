' Base control for a fixed-size LCD panel, plus shared drawing helpers that derived panels call
' from their own painting. OnPaint fills the background and border, then leaves the page unit in
' points, so derived panels draw digits, symbols and the bar graph after calling it. The text
' helpers pick one of four sizes of the Helper.Monitor font and draw a decimal point separately
' unless that font fell back to Microsoft Sans Serif. A context menu renders the control into a
' bitmap and copies it to the clipboard or saves it to a file.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace TelviZa.UI.LCD
	<ComVisible(False)> _
	Friend MustInherit Class LcdBase
		Inherits Control

		Friend Shared ReadOnly SmallLcdFont As Font = New Font(Helper.Monitor, 6, FontStyle.Bold, GraphicsUnit.Point)
		Friend Shared ReadOnly LcdFont As Font = New Font(Helper.Monitor, 14, FontStyle.Bold, GraphicsUnit.Point)
		Friend Shared ReadOnly BigLcdFont As Font = New Font(Helper.Monitor, 20, FontStyle.Bold, GraphicsUnit.Point)
		Friend Shared ReadOnly VeryBigLcdFont As Font = New Font(Helper.Monitor, 26, FontStyle.Bold, GraphicsUnit.Point)
		'
		Friend Shared ReadOnly BackBrush As SolidBrush = New SolidBrush(Color.FromArgb(191, 218, 174))
		Friend Shared ReadOnly BorderPen As Pen = New Pen(Color.FromArgb(1, 1, 1), 3)
		Friend Shared ReadOnly ForePen As Pen = New Pen(Color.FromArgb(1, 1, 1), 1)
		Friend Shared ReadOnly ForeBrush As SolidBrush = New SolidBrush(Color.FromArgb(1, 1, 1))
		''' <summary>
		''' Half-transparent gray that GrayOut lays over the whole panel to dim it.
		''' </summary>
		Friend Shared ReadOnly GrayBrush As SolidBrush = New SolidBrush(Color.FromArgb(128, 128, 128, 128))
		''' <summary>
		''' The panel colours of ForeBrush and BackBrush, for panels that make their own brushes in a
		''' shared constructor. Shared, so they shadow the control's instance colours.
		''' </summary>
		Friend Shared Shadows ReadOnly ForeColor As Color = ForeBrush.Color
		Friend Shared Shadows ReadOnly BackColor As Color = BackBrush.Color
		''' <summary>
		''' Symbol box of 26 by 16 at 96 DPI, with both sides scaled by the horizontal DPI; at 144
		''' DPI it becomes 39 by 24.
		''' </summary>
		Private Shared ReadOnly SymbolSize As Size = New Size(CInt(26 * Helper.DpiX / 96), CInt(16 * Helper.DpiX / 96))
		Private Shared ReadOnly symBatt As Icon = Helper.GetIcon("battery.ico")
		Private Shared ReadOnly symCont As Icon = Helper.GetIcon("continuity.ico", SymbolSize)
		Private Shared ReadOnly symDiode As Icon = Helper.GetIcon("diode.ico")
		''' <summary>
		''' When the LCD font resolves to Microsoft Sans Serif, DrawLCD writes the text as is,
		''' without the separate decimal-point pass.
		''' </summary>
		Private Shared ReadOnly Fallback As Boolean = (Helper.Monitor.Name = "Microsoft Sans Serif")

		''' <summary>
		''' Minimum and maximum sizes are set to the same value, so together with FixedWidth and
		''' FixedHeight the panel cannot be resized. At 120 DPI, for example, 236 by 153 becomes 295
		''' by 191.
		''' </summary>
		Friend Sub New()
			SetStyle(ControlStyles.AllPaintingInWmPaint _
				Or ControlStyles.FixedHeight _
				Or ControlStyles.FixedWidth _
				Or ControlStyles.OptimizedDoubleBuffer _
				Or ControlStyles.UserPaint, _
				True)
			Dim S As Size = New Size(CInt(236 * Helper.DpiX / 96), _
				CInt(153 * Helper.DpiX / 96))
			Size = S
			MyBase.MinimumSize = S
			MyBase.MaximumSize = S
			MyBase.ContextMenu = Context
			Context.MenuItems.AddRange(New MenuItem() {ContextCopyImage, ContextSaveImage})
			' Menu captions are filled here and can be filled again by calling SetText after the
			' language changes.
			SetText()
		End Sub

		Friend Sub SetText()
			ContextCopyImage.Text = App.L("LCD.Context.CopyImage")
			ContextSaveImage.Text = App.L("LCD.Context.SaveImage")
		End Sub

		Friend Overloads Property Data() As TelviZa.Devices.Device
			Get
				Return _Data
			End Get
			Set(ByVal Value As TelviZa.Devices.Device)
				_Data = Value
				' Repaints the panel whenever a new device is assigned.
				Invalidate()
			End Set
		End Property
		Private _Data As TelviZa.Devices.Device

		''' <summary>
		''' The fill and border are drawn in pixels, then the unit is switched to points. Derived
		''' OnPaint code that runs after this call therefore draws in points. The 3 px pen is
		''' centred on the Width-1 by Height-1 outline.
		''' </summary>
		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
			e.Graphics.PageUnit = GraphicsUnit.Pixel
			'
			' background
			e.Graphics.FillRectangle(BackBrush, e.ClipRectangle)
			e.Graphics.DrawRectangle(BorderPen, New Rectangle(0, 0, Width - 1, Height - 1))
			e.Graphics.PageUnit = GraphicsUnit.Point
		End Sub

		Friend Shared Sub DrawSmallLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
			DrawLCD(SmallLcdFont, Text, Position, g)
		End Sub

		Friend Shared Sub DrawLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
			DrawLCD(LcdFont, Text, Position, g)
		End Sub

		Friend Shared Sub DrawBigLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
			DrawLCD(BigLcdFont, Text, Position, g)
		End Sub

		Friend Shared Sub DrawVeryBigLCD(ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
			DrawLCD(VeryBigLcdFont, Text, Position, g)
		End Sub

		''' <summary>
		''' The decimal point is drawn in the cell of the digit before it, then the digits are drawn
		''' without the point at the same origin, so the digits do not shift. For "12.34", DPidx is
		''' 2, so " ." is drawn, followed by "1234". A point at index 0 gets no overlay and is only
		''' removed. Only the first point gets an overlay, but every point is removed.
		''' </summary>
		Private Shared Sub DrawLCD(ByVal Font As Font, ByVal Text As String, ByVal Position As Point, ByVal g As Graphics)
			If Fallback Then
				g.DrawString(Text, Font, ForeBrush, Position.X, Position.Y)
			Else
				' draw decimal point
				Dim DPidx As Integer = Text.IndexOf("."c)
				If DPidx > 0 Then
					g.DrawString(New String(" "c, DPidx - 1) + ".", Font, ForeBrush, Position.X, Position.Y)
				End If
				g.DrawString(Text.Replace(".", ""), Font, ForeBrush, Position.X, Position.Y)
			End If
		End Sub

		Friend Enum LcdSymbol
			Battery
			Continuity
			Diode
		End Enum

		''' <summary>
		''' The label font of a panel. Size is given in quarters of a point, so 24 gives 6 pt labels,
		''' the size of SmallLcdFont.
		''' </summary>
		Friend Shared Function GetFont(ByVal Size As Integer) As Font
			Return New Font(Helper.DefaultFont.FontFamily, Size / 4.0F, FontStyle.Regular, GraphicsUnit.Point)
		End Function

		''' <summary>
		''' A position given in 96 DPI units, scaled like the symbols in DrawSymbol.
		''' </summary>
		Friend Shared Function GetAbsPoint(ByVal X As Integer, ByVal Y As Integer) As Point
			Return New Point(CInt(X * Helper.MulX), CInt(Y * Helper.MulY))
		End Function

		''' <summary>
		''' A position on a label line. Scale is the line's height in percent of its number, so the
		''' glyphs of one line can be nudged against each other (138 for symbols, 150 for capitals).
		''' Under Mono, libgdiplus places text at pixels while it draws symbols and the bar graph in
		''' points, the unit OnPaint leaves; the panels give those at three quarters of the place.
		''' </summary>
		Friend Shared Function GetRelPoint(ByVal LineY As Integer, ByVal X As Integer, ByVal Scale As Integer) As Point
			Return GetAbsPoint(X, CInt(LineY * Scale / 100))
		End Function

		Friend Shared Sub DrawSymbol(ByVal Symbol As LcdSymbol, ByVal Position As Point, ByVal g As Graphics)
			' Position is in 96 DPI units and is scaled by DpiX and DpiY separately. An enum value
			' outside the three symbols throws.
			Dim P As Point = New Point(CInt(Position.X / 96 * Helper.DpiX), CInt(Position.Y / 96 * Helper.DpiY))
			Select Case Symbol
				Case LcdSymbol.Battery
					g.DrawIcon(symBatt, New Rectangle(P, SymbolSize))
				Case LcdSymbol.Continuity
					g.DrawIcon(symCont, New Rectangle(P, SymbolSize))
				Case LcdSymbol.Diode
					g.DrawIcon(symDiode, New Rectangle(P, SymbolSize))
				Case Else
					Throw New InvalidOperationException("Unknown LCD symbol!")
			End Select
		End Sub

		''' <summary>
		''' Draws one tick per unit from 0 to Maximum, inked only up to the absolute value. Ticks at
		''' multiples of ten are taller and have a dot below them; a negative value adds a minus
		''' dash on the left. For example, with Maximum 40, Mul is 3. Value -25 then shows the dash
		''' and lights ticks 0 to 25. The last tick sits at X+128, and the overload block sits at
		''' X+130.
		''' </summary>
		Friend Shared Sub DrawBargraph(ByVal Value As Integer, ByVal Maximum As Integer, ByVal MaxIsOL As Boolean, ByVal Position As Point, ByVal g As Graphics)
			Dim v As Integer = Math.Abs(Value)
			g.SmoothingMode = SmoothingMode.AntiAlias
			If Value < 0 Then g.FillRectangle(ForeBrush, Position.X, Position.Y + 6, 5, 2)
			Dim Mul As Single
			' Cases are tested in order, so a boundary value takes the wider spacing: 25 gives 4,
			' 50 gives 3, 70 gives 2.25.
			Select Case Maximum
				Case 0 To 25 : Mul = 4.0F
				Case 25 To 50 : Mul = 3.0F
				Case 50 To 70 : Mul = 2.25F
				Case Else : Mul = 1.5F
			End Select
			For i As Integer = 0 To Maximum
				Dim pX As Single = Position.X + 8 + (i * Mul)
				If i Mod 10 = 0 Then
					If v >= i Then g.DrawLine(ForePen, pX, Position.Y, pX, Position.Y + 10)
					g.FillEllipse(ForeBrush, pX - 1.125F, Position.Y + 13.5F, 2.25F, 2.25F)
				Else
					If v >= i Then g.DrawLine(ForePen, pX, Position.Y + 3, pX, Position.Y + 10)
					g.FillRectangle(ForeBrush, pX, Position.Y + 14.2F, 0.5F, 0.5F)
				End If
			Next i
			' The overload block shows when the value is past the scale, or exactly at its end
			' when MaxIsOL is set.
			If v > Maximum OrElse (v = Maximum AndAlso MaxIsOL) Then
				Dim pX As Single = Position.X + 10 + (Maximum * Mul)
				g.FillRectangle(ForeBrush, pX, Position.Y + 3, 3, 7.4F)
			End If
			' Anti-aliasing is switched back to None rather than to its previous setting.
			g.SmoothingMode = SmoothingMode.None
		End Sub

		''' <summary>
		''' Covers everything inside the one-pixel outer edge, then returns to points so later
		''' drawing keeps the unit OnPaint left.
		''' </summary>
		Protected Sub GrayOut(ByVal g As Graphics)
			g.PageUnit = GraphicsUnit.Pixel
			g.FillRectangle(GrayBrush, 1, 1, Width - 2, Height - 2)
			g.PageUnit = GraphicsUnit.Point
		End Sub

		Private Function CreateImage() As Bitmap
			Dim Bmp As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
			' Refresh paints the control synchronously so the bitmap holds the current reading.
			MyBase.Refresh()
			DrawToBitmap(Bmp, New Rectangle(0, 0, Width, Height))
			Return Bmp
		End Function

		Private WithEvents Context As New ContextMenu()
		Private WithEvents ContextCopyImage As New MenuItem()
		Private WithEvents ContextSaveImage As New MenuItem()

		Private Sub ContextCopyImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextCopyImage.Click
			' The bitmap is handed to the clipboard and is not disposed here.
			Clipboard.SetImage(CreateImage())
		End Sub

		Private Sub ContextSaveImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ContextSaveImage.Click
			Using Dlg As New SaveFileDialog()
				Dlg.Filter = App.L("LCD.Context.SaveImageFilter")
				If Dlg.ShowDialog() <> DialogResult.OK Then Exit Sub
				Using Bmp As Bitmap = CreateImage()
					' FilterIndex starts at 1, so the entries of the localized filter string must
					' come in the order PNG, BMP, JPEG.
					Select Case Dlg.FilterIndex
						Case 1 : Bmp.Save(Dlg.FileName, Imaging.ImageFormat.Png)
						Case 2 : Bmp.Save(Dlg.FileName, Imaging.ImageFormat.Bmp)
						Case 3 : Bmp.Save(Dlg.FileName, Imaging.ImageFormat.Jpeg)
						Case Else : Throw New App.DeveloperOutOfCoffeeException("Whoops! Unsupported file type selected!")
					End Select
				End Using
			End Using
		End Sub
	End Class

	<ComVisible(False)> _
	Friend NotInheritable Class Dummy
		Inherits TelviZa_2025
	End Class
End Namespace
