' Shows localized help in an embedded browser. The constructor picks a deflate-compressed MHT
' resource by UI language, unpacks it to a randomly named temp file and navigates to it. Closing
' the form deletes that file.
Imports System.IO

Namespace TelviZa.UI
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Friend NotInheritable Class HelpForm
    Inherits Form

    ''' <summary>
    ''' This initializer runs for each instance, so every open help window writes to and later
    ''' deletes its own temp file.
    ''' </summary>
    Private TempFile As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName & ".mht")

    Friend Sub New()
        Font = Helper.DefaultFont
        Icon = Helper.DefaultIcon
        Size = New Size(CInt(700 * Helper.MulX), CInt(500 * Helper.MulY))
        Text = App.L("HelpForm.Title")

        BackColor = Color.White
        wbHelp.BackColor = Color.White
        wbHelp.Dock = DockStyle.Fill
        Controls.Add(wbHelp)

        Dim ResName As String
        ' Only German has its own help text; every other language falls back to English.
        Select Case App.L.Language
            Case "de" : ResName = "DMM.Help_DE.mht"
            Case Else : ResName = "DMM.Help_EN.mht"
        End Select

        ' Compressed resources carry an extra ".df" suffix. GetManifestResourceStream returns
        ' Nothing when the name is absent, which the next check catches.
        Using str As Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(ResName & ".df")
            If str Is Nothing Then
                Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
            End If

            Using fs As New FileStream(TempFile, FileMode.Create, FileAccess.Write, FileShare.None, 32768)
                Using ds As New Compression.DeflateStream(str, Compression.CompressionMode.Decompress)
                    Dim buffer(32767) As Byte
                    Dim nbytes As Integer
                    ' Copies in 32 KB chunks until Read returns 0, which marks the end of the
                    ' decompressed data.
                    Do
                        nbytes = ds.Read(buffer, 0, buffer.Length)
                        If nbytes <= 0 Then Exit Do
                        fs.Write(buffer, 0, nbytes)
                    Loop
                End Using
            End Using
        End Using

        ' Backslashes become forward slashes to form a valid file URL.
        wbHelp.Navigate("file://" & TempFile.Replace("\"c, "/"c))
    End Sub

    Private Sub HelpForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            File.Delete(TempFile)
        Catch
            'Virus scanners may keep the file open ...
        End Try
    End Sub
End Class
End Namespace
