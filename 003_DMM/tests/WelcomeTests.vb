''' <summary>
''' Checks that the welcome dialog lists each language found in the loaded texts and relabels itself
''' when another is chosen; it adds German texts to the Setup's own resource and, whether or not the
''' test passes, reloads the plain resource so later tests see the default texts again.
''' </summary>
Public Class WelcomeTests
    Inherits SetupTestBase

    <Fact>
    Public Sub ListsTheLanguagesOfTheTextsAndRelabelsOnChoice()
        Dim Loc As String
        Using Reader As New StreamReader(GetType(TelviZa.App).Assembly.GetManifestResourceStream("TelviZa.Setup.loc"))
            ' Each added text is a language-prefixed key, a tab and the text; {0} receives the
            ' product name.
            Loc = Reader.ReadToEnd & "de.Welcome.Title" & vbTab & "Willkommen bei {0}" & vbLf & "de.Welcome.Language" & vbTab & "Sprache:" & vbLf & vbLf
        End Using
        Try
            TelviZa.App.L.Load(New MemoryStream(Text.Encoding.UTF8.GetBytes(Loc)))
            Using Dialog As New WelcomeDialog
                Dim Combo As ComboBox = Find(Of ComboBox)(Dialog).Single
                Dim Items As String() = Combo.Items.Cast(Of String).ToArray
                Assert.Equal(2, Items.Length)
                Assert.StartsWith("en (", Items(0))
                Assert.StartsWith("de (", Items(1))
                Assert.Equal(0, Combo.SelectedIndex)
                Assert.Equal("Welcome to the TelviZa DMM Tool setup", Dialog.Text)

                Combo.SelectedIndex = 1
                Assert.Equal("de", TelviZa.App.L.Language)
                Assert.Equal("Willkommen bei TelviZa DMM Tool", Dialog.Text)
                Assert.Contains(Find(Of Label)(Dialog), Function(L) L.Text = "Sprache:")
            End Using
        Finally
            ' Also resets the chosen language to the default.
            LoadTexts()
        End Try
    End Sub
End Class
