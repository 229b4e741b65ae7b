' Provides a base for fixed-size modal dialogs with an optional image, a bold header, an italic
' help line, a white content panel, a link label, and OK and Cancel buttons. A derived class
' follows a set order in its constructor. It sets Image, Text, Help and OkOnly, adds its controls
' through the shadowed Controls property (which fills the panel), and then calls ApplyLayout,
' which sizes the panel and the form around that content. Clicking OK runs OnValidate, then OnOk,
' and closes the dialog with DialogResult.OK only when validation succeeds. Cancel closes the
' dialog directly.
Imports System.Drawing.Drawing2D

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)>
Friend MustInherit Class DialogBase
    Inherits Form

    Protected Const DefaultLabelWidth As Integer = 140
    Protected Const DefaultControlWidth As Integer = 210

#Region " Constructor "

    ''' <summary>
    ''' The control fields are already created when this body runs. MyBase.Controls is used here
    ''' because Controls is shadowed further down to mean the content panel, so these controls go
    ''' onto the form itself.
    ''' </summary>
    Friend Sub New()
        Font = Helper.DefaultFont
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        Icon = Helper.DefaultIcon
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ' Text is overridden below to mean the header label, so MyBase.Text is needed here to set
        ' the window caption.
        MyBase.Text = "TelviZa DMM Tool"

        AcceptButton = btnOk
        CancelButton = btnCancel

        MyBase.Controls.AddRange(New Control() {pbImage, lblHeader, lblHelp, pnlContent, lblCustom, btnOk, btnCancel})

        ' Scales a 64 by 64 image area by MulX and MulY, and Zoom fits any image into that area.
        pbImage.Size = New Size(CInt(64 * MulX), CInt(64 * MulY))
        pbImage.SizeMode = PictureBoxSizeMode.Zoom

        lblHeader.Font = BoldFont
        lblHeader.AutoSize = True
        lblHeader.Text = "No text set :("
        lblHeader.Location = New Point(OPadX, OPadY)

        lblHelp.Font = ItalicFont
        lblHelp.AutoSize = True
        lblHelp.Text = "No help set :("
        ' Used when there is no image. If an image is set, ApplyLayout moves both labels to the
        ' right of it.
        lblHelp.Location = New Point(OPadX, lblHeader.Bottom + IPadY)

        pnlContent.BackColor = Color.White

        btnOk.Text = L("TriggerDialogs.Ok")
        btnOk.UseVisualStyleBackColor = True

        ' Cancel closes the modal dialog by itself. OK has no DialogResult, so btnOk_Click decides
        ' whether the dialog closes.
        btnCancel.DialogResult = Windows.Forms.DialogResult.Cancel
        btnCancel.Text = L("TriggerDialogs.Cancel")
        btnCancel.UseVisualStyleBackColor = True
    End Sub

#End Region

#Region " Layout Methods "

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' A False result leaves the dialog open, so a derived class can keep the user on the form
        ' after a failed check.
        If Not OnValidate() Then Return
        OnOk()
        DialogResult = Windows.Forms.DialogResult.OK
        Close()
    End Sub

    Private Sub lblCustom_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lblCustom.LinkClicked
        LinkClicked(e)
    End Sub

    ''' <summary>
    ''' Must run after the content controls are placed, because the panel is sized from their right
    ''' and bottom edges. For example, if the content reaches right 300 and bottom 200, the panel
    ''' becomes 300 + OPadX wide and 200 + OPadY tall. It starts below whichever is lower, the help
    ''' label or the image.
    ''' </summary>
    Protected Sub ApplyLayout()
        pbImage.Visible = (pbImage.Image IsNot Nothing)

        If pbImage.Image IsNot Nothing Then
            pbImage.Location = New Point(OPadX, OPadY)
            lblHeader.Location = New Point(pbImage.Right + IPadX, OPadY)
            lblHelp.Location = New Point(pbImage.Right + IPadX, lblHeader.Bottom + IPadY)
        End If

        ' Both start at 0, so an empty panel comes out OPadX wide and OPadY tall.
        Dim ContentBottom, ContentRight As Integer
        For Each ctl As Control In pnlContent.Controls
            If ctl.Right > ContentRight Then ContentRight = ctl.Right
            If ctl.Bottom > ContentBottom Then ContentBottom = ctl.Bottom
        Next

        pnlContent.Bounds = New Rectangle(0, Math.Max(lblHelp.Bottom, If(pbImage.Image Is Nothing, 0, pbImage.Bottom)) + OPadY, ContentRight + OPadX, ContentBottom + OPadY)

        ' The form is as wide as the widest of the header, the help label and the panel. The panel
        ' is then stretched to that width, so its border lines run edge to edge.
        ClientSize = New Size(Math.Max(lblHeader.Right + OPadX, Math.Max(lblHelp.Right + OPadX, pnlContent.Width)), ClientSize.Height)
        pnlContent.Width = ClientSize.Width

        btnCancel.Visible = Not OkOnly

        ' With OkOnly set, one OK button spans the width inside the padding. Otherwise a 100 ×
        ' MulX wide OK button sits at the right, Cancel sits OPadX to its left, and the link label
        ' is placed only in this case.
        If OkOnly Then
            btnOk.Bounds = New Rectangle(OPadX, pnlContent.Bottom + OPadY, ClientSize.Width - OPadX * 2, OPadY * 2)
        Else
            lblCustom.Location = New Point(OPadX, pnlContent.Bottom + OPadY + CInt(5 * MulY))
            lblCustom.AutoSize = True

            btnOk.Bounds = New Rectangle(ClientSize.Width - OPadX - CInt(100 * MulX), pnlContent.Bottom + OPadY, CInt(100 * MulX), CInt(24 * MulY))

            btnCancel.Bounds = New Rectangle(btnOk.Left - OPadX - CInt(100 * MulX), btnOk.Top, btnOk.Width, btnOk.Height)
        End If

        ' The height is set last, after the buttons are placed, so the form ends OPadY below the
        ' lowest button.
        If OkOnly Then
            ClientSize = New Size(ClientSize.Width, btnOk.Bottom + OPadY)
        Else
            ClientSize = New Size(ClientSize.Width, btnCancel.Bottom + OPadY)
        End If

        ' The panel background is drawn as a bitmap: white with gray lines along the top and
        ' bottom edges.
        Dim Background As New Bitmap(pnlContent.Width, pnlContent.Height, Imaging.PixelFormat.Format24bppRgb)
        Using g As Graphics = Graphics.FromImage(Background)
            g.Clear(pnlContent.BackColor)
            g.DrawLine(Pens.Gray, 0, 0, pnlContent.Width, 0)
            g.DrawLine(Pens.Gray, 0, pnlContent.Height - 1, pnlContent.Width, pnlContent.Height - 1)
        End Using
        ' Frees the previous bitmap so that repeated ApplyLayout calls do not hold on to old
        ' images.
        If pnlContent.BackgroundImage IsNot Nothing Then pnlContent.BackgroundImage.Dispose()
        pnlContent.BackgroundImage = Background
    End Sub

    ''' <summary>
    ''' Derived classes override this to check or submit their input. Returning True lets OK close
    ''' the dialog.
    ''' </summary>
    Protected Overridable Function OnValidate() As Boolean
        Return True
    End Function

    Protected Overridable Sub OnOk()
    End Sub

    Protected Overridable Sub LinkClicked(ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Process.Start(e.Link.LinkData.ToString())
    End Sub

#End Region

#Region " Layout Properties "

    Protected Property Help() As String
        Get
            Return lblHelp.Text
        End Get
        Set(ByVal value As String)
            lblHelp.Text = value
        End Set
    End Property

    Protected Property Image() As Image
        Get
            Return pbImage.Image
        End Get
        Set(ByVal value As Image)
            pbImage.Image = value
        End Set
    End Property

    Protected ReadOnly Property CustomLabel() As LinkLabel
        Get
            Return lblCustom
        End Get
    End Property

    Protected Property OkText() As String
        Get
            Return btnOk.Text
        End Get
        Set(ByVal value As String)
            btnOk.Text = value
        End Set
    End Property

    Protected Property OkEnabled() As Boolean
        Get
            Return btnOk.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnOk.Enabled = value
        End Set
    End Property

    Protected Property CancelText() As String
        Get
            Return btnCancel.Text
        End Get
        Set(ByVal value As String)
            btnCancel.Text = value
        End Set
    End Property

    Protected Property CancelEnabled() As Boolean
        Get
            Return btnCancel.Enabled
        End Get
        Set(ByVal value As Boolean)
            btnCancel.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' Lets derived classes add content with plain Controls calls while the frame controls stay on
    ''' the form.
    ''' </summary>
    Protected Shadows ReadOnly Property Controls() As Control.ControlCollection
        Get
            Return pnlContent.Controls
        End Get
    End Property

    Public Overrides Property Text() As String
        Get
            ' Field initializers run only after the base Form constructor. A Text read during that
            ' constructor finds lblHeader still Nothing and gets an empty string.
            If lblHeader Is Nothing Then Return ""
            Return lblHeader.Text
        End Get
        Set(ByVal value As String)
            lblHeader.Text = value
        End Set
    End Property

#End Region

    Private pbImage As New PictureBox()
    Private lblHeader As New Label()
    Private lblHelp As New Label()
    Private pnlContent As New Panel()
    Private WithEvents lblCustom As New LinkLabel()
    Private WithEvents btnOk As New Button()
    Private btnCancel As New Button()

    Private LastValue As Double
    Protected OkOnly As Boolean
    ''' <summary>
    ''' Gives OK the initial focus. A derived class can also handle Shown to focus a field of its
    ''' own.
    ''' </summary>
    Private Sub DialogBase_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        btnOk.Select()
    End Sub
End Class
End Namespace
