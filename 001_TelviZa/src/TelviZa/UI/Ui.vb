' Three controls for the main window. The first is a fixed-size logo, rendered once into its
' background image. The second is a spinner that steps through ten frames of a cached strip on a
' timer. The third is a full-window overlay that shows a darkened capture of its parent, with a
' rounded panel holding the spinner and a caption. The overlay owns a spinner as a child,
' positions it whenever it rebuilds the capture, and paints the capture, panel and text in that
' order. Show needs a parent to do anything. Hide frees both bitmaps, which Redraw or Show build
' again.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace TelviZa.UI
	Friend NotInheritable Class Logo
		Inherits Control

		Private Shared ReadOnly LogoFont As Font = New Font(Helper.HelveticaBlack, 29, FontStyle.Bold Or FontStyle.Italic Or FontStyle.Underline, GraphicsUnit.Point)
		Private Shared ReadOnly LogoRFont As Font = New Font(Helper.HelveticaBlack, 10, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
		Private Shared ReadOnly SubFont As Font = New Font(Helper.HelveticaBlack, 12, FontStyle.Bold Or FontStyle.Italic, GraphicsUnit.Point)
		Private Shared ReadOnly LogoBrush As SolidBrush = New SolidBrush(Color.FromArgb(&HFF184797))
		Private Shared ReadOnly LogoShadow As SolidBrush = New SolidBrush(Color.FromArgb(85, Color.Black))

		Friend Sub New()
			BackColor = SystemColors.Control
			Dim S As Size = New Size(CInt(236 * Helper.MulX), CInt(59 * Helper.MulY))
			Size = S
			MyBase.MinimumSize = S
			MyBase.MaximumSize = S
			' Rendered once here; later repaints only show BackgroundImage.
			Dim Buffer As Bitmap = New Bitmap(Size.Width, Size.Height, Imaging.PixelFormat.Format24bppRgb)
			Using g As Graphics = Drawing.Graphics.FromImage(Buffer)
				g.Clear(BackColor)
				g.PageUnit = GraphicsUnit.Point
				g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
				g.TextContrast = 12
				' Each shadow string is drawn first, offset by one point right and down, so the
				' blue text covers it.
				g.DrawString("TelviZa", LogoFont, LogoShadow, 1, -4)
				g.DrawString("®", LogoRFont, LogoShadow, 163, -2)
				g.DrawString("DMM Tool".ToUpperInvariant(), SubFont, LogoShadow, 90, 31)
				g.DrawString("TelviZa", LogoFont, LogoBrush, 0, -5)
				g.DrawString("®", LogoRFont, LogoBrush, 162, -3)
				g.DrawString("DMM Tool".ToUpperInvariant(), SubFont, LogoBrush, 89, 30)
			End Using
			BackgroundImage = Buffer
		End Sub
	End Class

	Friend NotInheritable Class WaitAnimation
		Inherits Control

		''' <summary>
		''' ResetAnimation stretches the whole image into a column of ten AniSize squares, and
		''' OnPaint cuts frame AniStep out of that column.
		''' </summary>
		Private Shared Animation As Bitmap = Helper.GetImage("wheelwork_ani_128.png")
		Private Shared ReadOnly AniSize As Integer = CInt(64 * Helper.MulX)
		''' <summary>
		''' Shared by every instance, so a ResetAnimation from one instance replaces the frames, and
		''' their background colour, for all of them.
		''' </summary>
		Private Shared AniCache As Bitmap
		Private WithEvents RefreshTimer As Timer = New Timer()
		Private AniStep As Integer

		Friend Sub New()
			Size = New Size(AniSize, AniSize)
			SetStyle(ControlStyles.UserPaint _
					Or ControlStyles.Opaque _
					Or ControlStyles.AllPaintingInWmPaint, _
					True)
			' At 50 ms per frame, the ten frames make one turn every 500 ms.
			RefreshTimer.Interval = 50
			RefreshTimer.Enabled = True
			ResetAnimation(SystemColors.Control)
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			MyBase.Dispose(disposing)
			If RefreshTimer IsNot Nothing Then
				If RefreshTimer.Enabled Then
					RefreshTimer.Enabled = False
				End If
				RefreshTimer.Dispose()
				RefreshTimer = Nothing
			End If
		End Sub

		''' <summary>
		''' Cycles AniStep through 0 to 9, matching the ten frames in the cache.
		''' </summary>
		Private Sub RefreshTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles RefreshTimer.Tick
			AniStep += 1
			If AniStep > 9 Then
				AniStep = 0
			End If
			Invalidate()
		End Sub

		''' <summary>
		''' The background colour is baked into the opaque frame cache, so a colour change needs a
		''' rebuild.
		''' </summary>
		Protected Overrides Sub OnBackColorChanged(ByVal e As EventArgs)
			MyBase.OnBackColorChanged(e)
			ResetAnimation(BackColor)
		End Sub

		''' <summary>
		''' Left empty because OnPaint copies an opaque frame over the whole control, so erasing
		''' first would only flicker.
		''' </summary>
		Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
		End Sub

		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
			e.Graphics.CompositingMode = CompositingMode.SourceCopy
			e.Graphics.DrawImage(AniCache, New Rectangle(0, 0, AniSize, AniSize), _
				New Rectangle(0, AniSize * AniStep, AniSize, AniSize), GraphicsUnit.Pixel)
		End Sub

		''' <summary>
		''' The timer runs only while the control is visible.
		''' </summary>
		Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
			MyBase.OnVisibleChanged(e)
			RefreshTimer.Enabled = Visible
		End Sub

		''' <summary>
		''' Disposes the old cache, clears a fresh one to the colour, then draws with SourceOver so
		''' the image's transparent pixels take that colour.
		''' </summary>
		Private Shared Sub ResetAnimation(ByVal BackColor As Color)
			If AniCache IsNot Nothing Then AniCache.Dispose()
			AniCache = New Bitmap(AniSize, AniSize * 10, Imaging.PixelFormat.Format24bppRgb)
			Using g As Graphics = Drawing.Graphics.FromImage(AniCache)
				g.CompositingMode = CompositingMode.SourceCopy
				g.Clear(BackColor)
				g.CompositingMode = CompositingMode.SourceOver
				g.InterpolationMode = InterpolationMode.HighQualityBilinear
				g.DrawImage(Animation, New Rectangle(0, 0, AniCache.Width, AniCache.Height), New Rectangle(0, 0, Animation.Width, Animation.Height), GraphicsUnit.Pixel)
			End Using
		End Sub
	End Class

	Friend NotInheritable Class WaitControl
		Inherits Control

		''' <summary>
		''' Panel sizes and offsets are in 96 DPI units scaled by MulX and MulY; the corner radius
		''' is not scaled.
		''' </summary>
		Private Const InnerWidth As Integer = 350
		Private Const InnerHeight As Integer = 70
		Private Const Radius As Integer = 20
		Private Shared ReadOnly InnerBrush As SolidBrush = New SolidBrush(SystemColors.Window)
		Private Shared ReadOnly InnerPen As Pen = New Pen(SystemColors.ControlDarkDark, 3)
		Private Shared ReadOnly TextBrush As SolidBrush = New SolidBrush(SystemColors.WindowText)
		'
		Private BackImage, ForeImage As Bitmap
		Private Ani As WaitAnimation

		Friend Sub New()
			' The spinner stays hidden until RecreateBackground has placed it inside the panel.
			Ani = New WaitAnimation()
			SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
			Visible = False
			Text = "Please wait..."
			Dock = DockStyle.Fill
			Ani.Visible = False
			' Setting the colour rebuilds the shared frame cache on white.
			Ani.BackColor = Color.White
			Controls.Add(Ani)
		End Sub

		''' <summary>
		''' Both images are built while still hidden, so the parent capture does not contain the
		''' overlay itself. DoEvents lets pending messages be processed before Show returns. This
		''' lets the overlay appear even if the caller then keeps the UI thread busy.
		''' </summary>
		Friend Shadows Sub Show()
			If Parent Is Nothing Then Exit Sub
			RecreateBackground()
			RecreateForeground()
			Visible = True
			BringToFront()
			Application.DoEvents()
			Invalidate()
		End Sub

		''' <summary>
		''' Frees both bitmaps; Redraw or Show builds them again when needed.
		''' </summary>
		Friend Shadows Sub Hide()
			If Parent Is Nothing OrElse Not Visible Then Exit Sub
			Visible = False
			If BackImage IsNot Nothing Then
				BackImage.Dispose()
				BackImage = Nothing
			End If
			If ForeImage IsNot Nothing Then
				ForeImage.Dispose()
				ForeImage = Nothing
			End If
		End Sub

		Protected Overrides Sub Dispose(ByVal disposing As Boolean)
			MyBase.Dispose(disposing)
			If BackImage IsNot Nothing Then
				BackImage.Dispose()
				BackImage = Nothing
			End If
			If ForeImage IsNot Nothing Then
				ForeImage.Dispose()
				ForeImage = Nothing
			End If
		End Sub

		Private Sub Me_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles MyBase.Paint
			Redraw(e.Graphics)
		End Sub

		Private Sub Me_ParentChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.ParentChanged
			RecreateBackground()
			Invalidate()
		End Sub

		''' <summary>
		''' Hides itself and suspends the parent's redrawing while the capture is retaken at the new
		''' size, then shows itself again.
		''' </summary>
		Private Sub Me_SizeChanged(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.SizeChanged
			If Not Visible OrElse Parent Is Nothing Then Exit Sub
			Visible = False
			NativeMethods.BeginUpdate(Parent)
			RecreateBackground()
			Invalidate()
			NativeMethods.EndUpdate(Parent)
			Visible = True
		End Sub

		''' <summary>
		''' The capture is copied first, then the panel is blended over it so its transparent
		''' corners show the capture, then the caption is drawn. A missing image is rebuilt first.
		''' </summary>
		Private Sub Redraw(ByVal g As Graphics)
			If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Exit Sub
			If BackImage Is Nothing Then RecreateBackground()
			If ForeImage Is Nothing Then RecreateForeground()
			g.CompositingMode = CompositingMode.SourceCopy
			g.InterpolationMode = InterpolationMode.NearestNeighbor
			g.SmoothingMode = SmoothingMode.None
			'
			' Draw Background
			If BackImage IsNot Nothing Then g.DrawImageUnscaled(BackImage, New Point(0, 0))
			'
			g.CompositingMode = CompositingMode.SourceOver
			g.CompositingQuality = CompositingQuality.HighQuality
			'
			' Draw Foreground
			Dim R As Rectangle = New Rectangle((Width \ 2) - CInt(InnerWidth * Helper.MulX) \ 2, _
				(Height \ 2) - (CInt(InnerHeight * Helper.MulY) \ 2), _
				CInt(InnerWidth * Helper.MulX), _
				CInt(InnerHeight * Helper.MulY))
			If ForeImage IsNot Nothing Then g.DrawImageUnscaled(ForeImage, R.Location)
			'
			' Draw Text
			R = New Rectangle(Ani.Right, _
				(Height \ 2) - (CInt(InnerHeight * Helper.MulY) \ 2), _
				CInt(InnerWidth * Helper.MulX) - Ani.Width, _
				CInt(InnerHeight * Helper.MulY))
			g.TextRenderingHint = TextRenderingHint.ClearTypeGridFit
			Using SF As StringFormat = New StringFormat()
				SF.Alignment = StringAlignment.Center
				SF.LineAlignment = StringAlignment.Center
				g.DrawString(Text, DefaultFont, TextBrush, R, SF)
			End Using
		End Sub

		''' <summary>
		''' Takes a snapshot of the parent, darkens it, and positions the spinner. Reads the
		''' parent's current look, so the overlay must be hidden while this runs.
		''' </summary>
		Private Sub RecreateBackground()
			If BackImage IsNot Nothing Then BackImage.Dispose() : BackImage = Nothing
			If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Exit Sub
			BackImage = New Bitmap(ClientSize.Width, ClientSize.Height, Imaging.PixelFormat.Format24bppRgb)
			Using g As Graphics = Drawing.Graphics.FromImage(BackImage)
				g.Clear(BackColor)
				'
				' Draw darker, but blured background
				Dim WidthDiff As Integer = (Parent.Width - Parent.ClientSize.Width) \ 2
				Dim HeightDiff As Integer = Parent.Height - Parent.ClientRectangle.Height - WidthDiff
				Dim IA As System.Drawing.Imaging.ImageAttributes = New System.Drawing.Imaging.ImageAttributes()
				' Each output channel is a quarter of its own value plus an eighth of each other
				' channel. This halves brightness and pulls colours toward gray; pure red 255,0,0
				' becomes about 64,32,32.
				Dim cm As System.Drawing.Imaging.ColorMatrix = New System.Drawing.Imaging.ColorMatrix(New Single()() {New Single() {0.25F, 0.125F, 0.125F, 0, 0}, New Single() {0.125F, 0.25F, 0.125F, 0, 0}, New Single() {0.125F, 0.125F, 0.25F, 0, 0}, New Single() {0, 0, 0, 1, 0}, New Single() {0, 0, 0, 0, 1}})
				IA.SetColorMatrix(cm)
				Using Capture As Bitmap = New Bitmap(Parent.Width, Parent.Height, Imaging.PixelFormat.Format24bppRgb)
					Parent.DrawToBitmap(Capture, New Rectangle(0, 0, Parent.Width, Parent.Height))
					g.DrawImage(Capture, New Rectangle(0, 0, BackImage.Width, BackImage.Height), WidthDiff, HeightDiff, BackImage.Width, BackImage.Height, GraphicsUnit.Pixel, IA)
				End Using
			End Using
			'
			' Position Animation
			Dim LocX As Integer = (Width \ 2) - CInt(InnerWidth * Helper.MulX) \ 2 + (CInt(6 * Helper.MulX))
			Dim LocY As Integer = (Height \ 2) - (CInt(InnerHeight * Helper.MulY) \ 2) + (CInt(3 * Helper.MulX))
			Ani.Location = New Point(LocX, LocY)
			Ani.Visible = True
		End Sub

		''' <summary>
		''' Builds the rounded panel in bitmap-local coordinates. The arcs sit one pixel in from the
		''' right and bottom edges so the outline stays inside the bitmap.
		''' </summary>
		Private Sub RecreateForeground()
			If ForeImage IsNot Nothing Then ForeImage.Dispose() : ForeImage = Nothing
			If Parent Is Nothing OrElse Width <= 0 OrElse Height <= 0 Then Exit Sub
			Dim R As Rectangle = New Rectangle((Width \ 2) - CInt(InnerWidth * Helper.MulX) \ 2, _
				(Height \ 2) - (CInt(InnerHeight * Helper.MulY) \ 2), _
				CInt(InnerWidth * Helper.MulX), _
				CInt(InnerHeight * Helper.MulY))
			'
			' Draw Background
			Using gp As GraphicsPath = New GraphicsPath()
				gp.AddArc(0, 0, Radius, Radius, 180, 90)
				gp.AddArc(R.Width - Radius - 1, 0, Radius, Radius, 270, 90)
				gp.AddArc(R.Width - Radius - 1, R.Height - Radius - 1, Radius, Radius, 0, 90)
				gp.AddArc(0, R.Height - Radius - 1, Radius, Radius, 90, 90)
				gp.CloseFigure()
				' Premultiplied ARGB leaves the corners outside the path transparent when Redraw
				' blends the panel.
				ForeImage = New Bitmap(R.Width, R.Height, Imaging.PixelFormat.Format32bppPArgb)
				Using g As Graphics = Drawing.Graphics.FromImage(ForeImage)
					g.InterpolationMode = InterpolationMode.HighQualityBicubic
					g.SmoothingMode = SmoothingMode.HighQuality
					g.FillPath(InnerBrush, gp)
					g.DrawPath(InnerPen, gp)
				End Using
			End Using
		End Sub
	End Class
End Namespace
