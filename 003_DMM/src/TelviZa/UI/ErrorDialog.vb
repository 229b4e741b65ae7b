' Shows an exception's details together with fields for the user's name, email and feedback, and
' posts a report when the user sends it. The constructor fills the DialogBase content panel and
' calls ApplyLayout. OnValidate builds the report, saves the name and email, and sends the form.
' It returns True only on a "200 OK" reply, so the dialog stays open after a failure. The link
' opens PrivacyForm, which unpacks an embedded LZMA-compressed MHT page into a temp file and shows
' it in a WebBrowser, then deletes the file when the form closes.
Imports TelviZa.Core

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class ErrorDialog
    Inherits DialogBase

    Private lblDetails As New Label()
    Private txtDetails As New TextBox()

    Private lblPrivateDataHeader As New Label()
    Private lblUser As New Label()
    Private txtUser As New TextBox()
    Private lblEmail As New Label()
    Private txtEmail As New TextBox()

    Private lblFeedback As New Label()
    Private txtFeedback As New TextBox()

    ''' <summary>
    ''' Kept so the exception can be formatted twice: shortened for display and in full for the
    ''' report.
    ''' </summary>
    Private ReadOnly ex As Exception

    ''' <summary>
    ''' Where the report is posted; a run or test on this machine points it at a local server.
    ''' </summary>
    Friend Shared ReportUrl As New Uri("https://reports.example/mailer/bug.php")

    Friend Sub New(ByVal ex As Exception)
        Me.ex = ex

        Image = GetImage("Error_128.png")
        ' Inside a derived class, MyBase.Text calls DialogBase's override, so this sets the header
        ' label rather than the window caption.
        MyBase.Text = L("ErrorDialog.Title")

        Help = L("ErrorDialog.Message")
        OkText = L("ErrorDialog.Send")
        CustomLabel.Text = L("PrivacyForm.Label")
        ' Makes the whole label text one link. Clicks go to the LinkClicked override below rather
        ' than starting a process.
        CustomLabel.Links.Add(0, CustomLabel.Text.Length)

        ' Controls is DialogBase's shadowed property, so these controls go into the content panel.
        Controls.AddRange(New Control() {lblDetails, txtDetails, lblPrivateDataHeader, lblUser, txtUser, lblEmail, txtEmail, lblFeedback, txtFeedback})

        lblDetails.AutoSize = True
        lblDetails.Location = New Point(OPadX, OPadY)
        lblDetails.Text = L("ErrorDialog.ErrorDetails")

        txtDetails.Multiline = True
        txtDetails.Bounds = New Rectangle(OPadX, lblDetails.Bottom + IPadY, CInt(350 * MulX) - IPadX, CInt(100 * MulY))
        txtDetails.ReadOnly = True
        txtDetails.ScrollBars = ScrollBars.Vertical

        lblPrivateDataHeader.AutoSize = True
        lblPrivateDataHeader.Location = New Point(OPadX, txtDetails.Bottom + IPadY)
        lblPrivateDataHeader.Text = L("ErrorDialog.PrivateDataHeader")

        lblUser.AutoSize = True
        lblUser.Location = New Point(OPadX, lblPrivateDataHeader.Bottom + IPadY + 2)
        lblUser.Text = L("ErrorDialog.YourName")

        ' The text boxes start at 140 × MulX + IPadX, which puts them in a column to the right of
        ' the labels, and they match the label height.
        txtUser.Bounds = New Rectangle(CInt(140 * MulX) + IPadX, lblUser.Top, CInt(210 * MulX), lblUser.Height)

        lblEmail.AutoSize = True
        lblEmail.Location = New Point(OPadX, txtUser.Bottom + IPadY + 2)
        lblEmail.Text = L("ErrorDialog.YourEmail")

        txtEmail.Bounds = New Rectangle(CInt(140 * MulX) + IPadX, lblEmail.Top, CInt(210 * MulX), lblEmail.Height)

        lblFeedback.AutoSize = True
        lblFeedback.Location = New Point(OPadX, txtEmail.Bottom + IPadY)
        lblFeedback.Text = L("ErrorDialog.FeedbackHeader")

        txtFeedback.Multiline = True
        txtFeedback.Bounds = New Rectangle(OPadX, lblFeedback.Bottom + IPadY, CInt(350 * MulX) - IPadX, CInt(100 * MulY))
        txtFeedback.AcceptsReturn = True

        ' True trims the displayed trace at the first framework frame. The report uses False
        ' instead.
        txtDetails.Text = CreateExceptionMessage(ex, True)
        txtUser.Text = Settings.LastUser
        txtEmail.Text = Settings.LastMail

        ' Called last, once every content control has its final bounds.
        ApplyLayout()
    End Sub

    Private Sub ErrorDialog_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        txtFeedback.Focus()
    End Sub

    Protected Overrides Function OnValidate() As Boolean
        ' The padded keys align the field names in the sent text. Dictionary.Add rejects a key
        ' that the collection already holds, and these calls run outside the Try.
        Dim info As Dictionary(Of String, String) = Online.GetSystemInfoCollection()
        info.Add("Name      ", txtUser.Text.Trim())
        info.Add("EMail     ", txtEmail.Text.Trim())
        info.Add("Feedback  ", txtFeedback.Text.Trim())
        info.Add("Exception ", CrLf & CreateExceptionMessage(ex, False))

        ' These are stored before sending, so they are kept even if the send fails.
        Settings.LastUser = txtUser.Text
        Settings.LastMail = txtEmail.Text

        Try
            Dim Response As String = Online.SendForm(info, ReportUrl)
            ' Any reply not starting with "200 OK" (case ignored) is thrown so that it reaches the
            ' same failure message as a network error.
            If Not Response.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then Throw New Exception(Response)
            MsgBox(L("ErrorDialog.Success"), MsgBoxStyle.Information)
            Return True
        Catch ex As Exception
            MsgBox(String.Format(L("ErrorDialog.Failure"), ex.ToString()), MsgBoxStyle.Critical)
            ' False keeps the dialog open so the user can retry or cancel.
            Return False
        End Try
    End Function

    Protected Overrides Sub LinkClicked(ByVal e As LinkLabelLinkClickedEventArgs)
        Using f As New PrivacyForm()
            f.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain and indents each level four spaces deeper. For example, an
    ''' exception wrapping one that wraps a third yields headers at columns 0, 4 and 8. '+' in
    ''' nested type names becomes '.'.
    ''' </summary>
    Private Shared Function CreateExceptionMessage(ByVal ex As Exception, ByVal RemoveDotNet As Boolean) As String
        Dim Result As String = String.Empty
        Dim i As Integer = 0
        Dim e As Exception = ex
        Do Until e Is Nothing
            Result &= New String(" "c, i) & "► " & e.GetType().ToString().Replace("+"c, "."c) & " - " & e.Message & CrLf
            If Not String.IsNullOrEmpty(e.StackTrace) Then Result &= New String(" "c, i) & "  " & CleanUpStackTrace(e.StackTrace, RemoveDotNet)
            i += 4
            e = e.InnerException
        Loop
        Return Result
    End Function

    ''' <summary>
    ''' Cuts the local path prefix up to the marker folder from the trace. When RemoveDotNet is set,
    ''' it also drops every line from the first framework frame onward.
    ''' </summary>
    Private Shared Function CleanUpStackTrace(ByVal Trace As String, ByVal RemoveDotNet As Boolean) As String
        Dim Index As Integer = Trace.IndexOf("TelviZa Software")
        Dim Start As Integer, Result As String

        If Index < 0 Then
            Start = 0
            Result = Trace
        Else
            ' Start is one character before the last ':' preceding the marker, which is the drive
            ' letter. The removed span ends after the 17 characters of "TelviZa Software". For
            ' example, "in C:\Src\TelviZa Software\App\X.vb" becomes "in \App\X.vb", and every
            ' identical prefix in the trace is removed.
            Start = Trace.Substring(0, Index).LastIndexOf(":"c) - 1
            Result = Trace.Replace(Trace.Substring(Start, (Index + 17) - Start), String.Empty)
        End If

        If RemoveDotNet Then
            ' Splits on both CR and LF, and drops empty entries so that CRLF pairs leave no blank
            ' lines.
            Dim Lines() As String = Result.Split(Environment.NewLine.ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
            Result = String.Empty
            For i As Integer = 0 To Lines.Length - 1
                ' Stops at the first line containing " System.", so later lines are dropped too.
                ' For lines "at App.A", "at System.X" and "at App.B", only the first is kept.
                If Lines(i).Contains(" System.") Then Exit For
                Result &= Lines(i) & Environment.NewLine
            Next
        End If

        Return Result
    End Function
End Class

<System.Runtime.InteropServices.ComVisible(False)>
Friend NotInheritable Class PrivacyForm
    Inherits Form

    Private wbHelp As New WebBrowser()
    ''' <summary>
    ''' The random name keeps each form's copy separate. The .mht extension lets the browser open it
    ''' as a web archive.
    ''' </summary>
    Private TempFile As String = IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName & ".mht")

    Friend Sub New()
        Font = Helper.DefaultFont
        Icon = Helper.DefaultIcon

        Me.Size = New Size(CInt(700 * MulX), CInt(500 * MulY))
        Text = String.Format(L("PrivacyForm.Title"), "DMM Tool")

        BackColor = Color.White

        wbHelp.BackColor = Color.White
        wbHelp.Dock = DockStyle.Fill
        Controls.Add(wbHelp)

        Dim ResourceName As String
        ' "de" gets the German page, and any other language gets the English one.
        Select Case L.Language
            Case "de"
                ResourceName = App.NS & ".Privacy_DE.mht"
            Case Else
                ResourceName = App.NS & ".Privacy_EN.mht"
        End Select

        Using Compressed As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceName & ".lzma")
            If Compressed Is Nothing Then Throw New App.DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
            Using Page As New IO.FileStream(TempFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 32768)
                ' In the LZMA stream header, the first 5 bytes are the decoder properties.
                Dim Properties(4) As Byte
                If Compressed.Read(Properties, 0, 5) <> 5 Then Throw New App.DeveloperOutOfCoffeeException("input .lzma is too short")
                Dim Decoder As New SevenZip.Compression.LZMA.Decoder()
                Decoder.SetDecoderProperties(Properties)

                Dim FileSize As Long = 0
                ' The next 8 bytes are the uncompressed size, least significant byte first. For
                ' example, bytes 00 10 00 00 00 00 00 00 give 4096.
                For i As Integer = 0 To 7
                    Dim v As Integer = Compressed.ReadByte()
                    If v < 0 Then Throw New Exception("Can't Read 1")
                    FileSize = FileSize Or CLng(v) << (8 * i)
                Next

                ' Everything after the 13 header bytes is compressed data.
                Dim compressedSize As Long = Compressed.Length - Compressed.Position

                Decoder.Code(Compressed, Page, compressedSize, FileSize, Nothing)
            End Using
        End Using

        ' Runs after the FileStream is closed, so the page is fully written. Backslashes become
        ' slashes to form the file URL.
        wbHelp.Navigate("file://" & TempFile.Replace("\"c, "/"c))
    End Sub

    Private Sub PrivacyForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            ' Errors are ignored, for example while the browser still has the file open.
            IO.File.Delete(TempFile)
        Catch
        End Try
    End Sub
End Class
End Namespace
