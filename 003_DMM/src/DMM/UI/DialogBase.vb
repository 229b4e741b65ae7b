' Base form for the installer dialogs. It provides a header area with an optional image, a bold
' title and italic help text, then a white content panel, then OK and Cancel buttons. Derived
' dialogs add their controls through the shadowed Controls property, set Text, Help, Image and
' OkOnly, and then call ApplyLayout, which sizes the panel and the form to fit. Clicking OK calls
' OnValidate and then OnOk before closing with OK, while Cancel closes with Cancel through
' CancelButton. All sizes scale with Helper's DPI multipliers and padding.
Imports System.Runtime.InteropServices

Namespace DMM.UI
	<ComVisible(False)>
	Friend MustInherit Class DialogBase

		Protected Const DefaultLabelWidth As Integer = 140
		Protected Const DefaultControlWidth As Integer = 210

		Private LastValue As Double
		''' <summary>
		''' Read by ApplyLayout. When true, Cancel is hidden and OK spans the full width.
		''' </summary>
		Protected OkOnly As Boolean

		Friend Sub New()
			MyBase.Font = Helper.DefaultFont
			FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
			Icon = Helper.DefaultIcon
			MaximizeBox = False
			MinimizeBox = False
			StartPosition = FormStartPosition.CenterParent
			' MyBase is needed because the Text override below sets the header label, not the
			' window caption.
			MyBase.Text = "TelviZa DMM Tool Setup"

			'Properties ok button
			AcceptButton = btnOk
			CancelButton = btnCancel

			' MyBase.Controls is used because Controls is shadowed to mean the content panel.
			MyBase.Controls.AddRange(New Control() {pbImage, lblHeader, lblHelp, pnlContent, btnOk, btnCancel})

			pbImage.SizeMode = PictureBoxSizeMode.Normal
			' 64×64 at 96 DPI, scaled by Helper's multipliers: at 120 DPI it becomes 80×80.
			pbImage.Size = New Size(CInt(64.0F * MulX), CInt(64.0F * MulY))
			pbImage.SizeMode = PictureBoxSizeMode.Zoom

			lblHeader.Font = BoldFont
			lblHeader.AutoSize = True
			lblHeader.Text = "No text set :("
			lblHeader.Location = New Point(OPadX, OPadY)

			lblHelp.Font = ItalicFont
			lblHelp.AutoSize = True
			lblHelp.Text = "No help set :("
			lblHelp.Location = New Point(OPadX, lblHeader.Bottom + IPadY)

			pnlContent.BackColor = Color.White

			btnOk.Text = L.Item("TriggerDialogs.Ok")
			btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
			btnCancel.Text = L.Item("TriggerDialogs.Cancel")
		End Sub

		Protected Sub ApplyLayout()
			' Without an image, the header and help labels keep their constructor positions at the
			' left padding.
			pbImage.Visible = (pbImage.Image IsNot Nothing)
			If pbImage.Image IsNot Nothing Then
				pbImage.Location = New Point(OPadX, OPadY)
				lblHeader.Location = New Point(pbImage.Right + IPadX, OPadY)
				lblHelp.Location = New Point(pbImage.Right + IPadX, lblHeader.Bottom + IPadY)
			End If

			Dim PanelY1 As Integer
			Dim PanelX1 As Integer
			' The panel's extent is the rightmost and lowest edge of its children, which are
			' placed relative to the panel, plus one padding.
			For Each Ctrl As Control In pnlContent.Controls
				If Ctrl.Right > PanelX1 Then PanelX1 = Ctrl.Right
				If Ctrl.Bottom > PanelY1 Then PanelY1 = Ctrl.Bottom
			Next
			' The panel starts one padding below whichever is lower, the help label or the image.
			pnlContent.Bounds = New Rectangle(0, Math.Max(lblHelp.Bottom, If(pbImage.Image Is Nothing, 0, pbImage.Bottom)) + OPadY, PanelX1 + OPadX, PanelY1 + OPadY)

			' The width is the larger of the help label plus padding and the panel. The panel is
			' then stretched to it, and the height is set once the buttons are placed.
			ClientSize = New Size(Math.Max(lblHelp.Right + OPadX, pnlContent.Width), ClientSize.Height)
			pnlContent.Width = ClientSize.Width

			btnCancel.Visible = Not OkOnly

			If OkOnly Then
				' In OK-only mode, the single button fills the width between the paddings and is
				' two paddings tall.
				btnOk.Bounds = New Rectangle(OPadX, pnlContent.Bottom + OPadY, ClientSize.Width - OPadX * 2, OPadY * 2)
			Else
				' Otherwise both buttons are 100×24, scaled, and aligned right, with Cancel one
				' padding to the left of OK.
				btnOk.Bounds = New Rectangle(ClientSize.Width - OPadX - CInt(100.0F * MulX), pnlContent.Bottom + OPadY, CInt(100.0F * MulX), CInt(24.0F * MulY))
				btnCancel.Bounds = New Rectangle(btnOk.Left - OPadX - CInt(100.0F * MulX), btnOk.Top, btnOk.Width, btnOk.Height)
			End If

			If OkOnly Then
				ClientSize = New Size(ClientSize.Width, btnOk.Bottom + OPadY)
			Else
				ClientSize = New Size(ClientSize.Width, btnCancel.Bottom + OPadY)
			End If

			' Draws a white background with gray lines at the top and bottom edges of the panel.
			' The previous bitmap is disposed so that repeated layouts don't keep old images
			' alive.
			Dim Background As New Bitmap(pnlContent.Width, pnlContent.Height, Drawing.Imaging.PixelFormat.Format24bppRgb)
			Using G As Graphics = Graphics.FromImage(Background)
				G.Clear(pnlContent.BackColor)
				G.DrawLine(Pens.Gray, 0, 0, pnlContent.Width, 0)
				G.DrawLine(Pens.Gray, 0, pnlContent.Height - 1, pnlContent.Width, pnlContent.Height - 1)
			End Using
			If pnlContent.BackgroundImage IsNot Nothing Then pnlContent.BackgroundImage.Dispose()
			pnlContent.BackgroundImage = Background
		End Sub

		Private Sub DialogBase_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		End Sub

		Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
			' If validation fails, the dialog stays open. OnOk runs only after validation passes
			' and before the result is set.
			If Not Me.OnValidate Then Return
			Me.OnOk()
			DialogResult = System.Windows.Forms.DialogResult.OK
			Close()
		End Sub

		Protected Overridable Sub OnNewValue(ByVal ValueText As String)
		End Sub

		Protected Overridable Function OnValidate() As Boolean
			Return True
		End Function

		Protected Overridable Sub OnOk()
		End Sub

		Protected Property Help As String
			Get
				Return lblHelp.Text
			End Get
			Set(ByVal value As String)
				lblHelp.Text = value
			End Set
		End Property

		Protected Property Image As Image
			Get
				Return pbImage.Image
			End Get
			Set(ByVal value As Image)
				pbImage.Image = value
			End Set
		End Property

		Protected Property OkText As String
			Get
				Return btnOk.Text
			End Get
			Set(ByVal value As String)
				btnOk.Text = value
			End Set
		End Property

		Protected Property OkEnabled As Boolean
			Get
				Return btnOk.Enabled
			End Get
			Set(ByVal value As Boolean)
				btnOk.Enabled = value
			End Set
		End Property

		Protected Property CancelText As String
			Get
				Return btnCancel.Text
			End Get
			Set(ByVal value As String)
				btnCancel.Text = value
			End Set
		End Property

		Protected Property CancelEnabled As Boolean
			Get
				Return btnCancel.Enabled
			End Get
			Set(ByVal value As Boolean)
				btnCancel.Enabled = value
			End Set
		End Property

		''' <summary>
		''' Shadows Form.Controls, so controls that derived dialogs add land in the content panel.
		''' </summary>
		Protected ReadOnly Property Controls As Control.ControlCollection
			Get
				Return pnlContent.Controls
			End Get
		End Property

		Public Overrides Property Text As String
			Get
				' Returns "" while the header label does not exist yet.
				Return If(lblHeader Is Nothing, "", lblHeader.Text)
			End Get
			Set(ByVal value As String)
				lblHeader.Text = value
			End Set
		End Property
	End Class
End Namespace
