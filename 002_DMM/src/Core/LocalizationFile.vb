' Holds translated strings loaded from a UTF-8 line format and answers lookups for a chosen
' language. Each entry is stored under "<language>.<name>". Entries with an empty language part,
' whose keys start with ".", act as the default text and define the set of names. Item tries the
' current or given language first and falls back to the default entry. AllKeys, Languages and
' LanguageFinished derive their results by scanning the same keys. Load replaces the whole table,
' so it has to run before lookups.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Core
    Friend NotInheritable Class LocalizationFile

        Private Shared ReadOnly Encoding As Encoding = Encoding.UTF8
        ''' <summary>
        ''' Only the first tab on a line splits key from text, so any later tabs stay in the text.
        ''' </summary>
        Private Const KeyIxSeperator As Char = vbTab
        ''' <summary>
        ''' Stands for a line break inside one entry, since each entry must fit on one physical
        ''' line.
        ''' </summary>
        Private Const LineSeperator As Char = "¶"

        ''' <summary>
        ''' A Hashtable returns Nothing for a missing key instead of throwing, which the Item
        ''' lookups rely on.
        ''' </summary>
        Private Content As New Hashtable
        Private _Language As String = ""

        ''' <summary>
        ''' Sorted language prefixes, built on the first read of Languages and reused afterwards.
        ''' </summary>
        Private LanguagesCache As String()

        Friend ReadOnly Property AllKeys As ObjectModel.ReadOnlyCollection(Of String)
            Get
                Dim List As New List(Of String)(Content.Count)
                Dim Key As String

                ' Only default entries are listed, so a name present only under some language is
                ' left out.
                For Each Key In Me.Content.Keys
                    If Not Key.StartsWith(".", StringComparison.Ordinal) Then
                        Continue For
                    End If
                    ' Strips the leading dot, e.g. ".MainForm.LaunchText" becomes
                    ' "MainForm.LaunchText".
                    Key = Key.Substring(Key.IndexOf("."c) + 1)

                    If Not List.Contains(Key) Then
                        List.Add(Key)
                    End If
                Next Key

                List.Sort()

                Return New ObjectModel.ReadOnlyCollection(Of String)(List)
            End Get
        End Property

        Friend ReadOnly Property Languages As ObjectModel.ReadOnlyCollection(Of String)
            Get
                If LanguagesCache Is Nothing Then
                    Dim Result As New List(Of String)
                    Dim Key As String

                    For Each Key In Me.Content.Keys
                        ' Takes everything before the first dot, e.g. "de.MainForm.LaunchText"
                        ' gives "de". Default entries yield the empty string, which sorts first.
                        Key = Key.Substring(0, Key.IndexOf("."c))
                        If Not Result.Contains(Key) Then
                            Result.Add(Key)
                        End If
                    Next Key
                    Result.Sort()
                    LanguagesCache = Result.ToArray
                End If

                Return New ObjectModel.ReadOnlyCollection(Of String)(LanguagesCache)
            End Get
        End Property

        ''' <summary>
        ''' Fraction of default names that also have an entry for the language, e.g. 3 of 4 gives
        ''' 0.75. With no default entries the floating-point division 0/0 gives NaN.
        ''' </summary>
        Friend ReadOnly Property LanguageFinished(ByVal Language As String) As Single
            Get
                Dim Count As Integer
                Dim CountDone As Integer
                Dim Key As String

                For Each Key In Content.Keys
                    If Not Key.StartsWith(".", StringComparison.Ordinal) Then
                        Continue For
                    End If
                    Key = Key.Substring(Key.IndexOf("."c) + 1)
                    Count += 1

                    ' An entry that exists but is empty still counts as done here, even though
                    ' Item falls back past it.
                    If Content.ContainsKey(Language & "." & Key) Then
                        CountDone += 1
                    End If
                Next Key

                Return CountDone / Count
            End Get
        End Property

        Friend Property Language As String
            Get
                Return _Language
            End Get
            Set(ByVal value As String)
                _Language = value
            End Set
        End Property

        Default Friend Overloads ReadOnly Property Item(ByVal Key As String) As String
            Get
                Return Item(Key, _Language, False)
            End Get
        End Property

        Default Friend Overloads ReadOnly Property Item(ByVal Key As String, ByVal Language As String) As String
            Get
                Return Item(Key, Language, False)
            End Get
        End Property

        ''' <summary>
        ''' With NoFallback the raw entry is returned, which is Nothing when the language has none.
        ''' </summary>
        Default Friend Overloads ReadOnly Property Item(ByVal Key As String, ByVal Language As String, ByVal NoFallback As Boolean) As String
            Get
                If NoFallback Then
                    Return Content.Item(Language & "." & Key)
                End If

                Dim Result As String
                Result = Content.Item(Language & "." & Key)
                ' A missing or empty translation falls through to the default. For example, with
                ' "de" and no "de.MainForm.SetupText", the ".MainForm.SetupText" text is returned,
                ' or Nothing if that entry is absent too.
                If Not String.IsNullOrEmpty(Result) Then
                    Return Result
                End If
                Result = Content.Item("." & Key)

                Return Result
            End Get
        End Property

        Friend Overloads Sub Load(ByVal Stream As Stream)
            Content.Clear()
            Dim KeyIx As Integer
            Dim Key As String
            Dim Line As String
            ' Disposing the reader also closes the passed stream, so the caller cannot read it
            ' again.
            Using Reader As New StreamReader(Stream, Encoding)
                Do Until Reader.EndOfStream
                    Line = Reader.ReadLine
                    ' A line without a tab gives -1 here and the Substring call below then throws.
                    ' Every line, blank ones included, therefore needs a tab.
                    KeyIx = Line.IndexOf(KeyIxSeperator)
                    Key = Line.Substring(0, KeyIx)

                    Line = Line.Substring(KeyIx + 1)
                    Line = Line.Replace(LineSeperator, System.Environment.NewLine)

                    ' Add throws on a repeated key, so each key may appear only once per file.
                    Me.Content.Add(Key, Line)
                Loop
            End Using
        End Sub

        Friend Overloads Sub Load(ByVal Filename As String)
            Using File As New FileStream(Filename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read, 32768)
                Dim Stream As System.IO.Stream = File
                ' Names ending in ".loc.gz" are decompressed while reading; any other name is read
                ' as plain text.
                If Filename.EndsWith(".loc.gz", StringComparison.OrdinalIgnoreCase) Then
                    Stream = New GZipStream(Stream, CompressionMode.Decompress)
                End If
                Load(Stream)

                ' Disposing the GZipStream closes the file as well, and the enclosing Using
                ' disposes the file stream a second time, which is allowed.
                Stream.Dispose()
            End Using
        End Sub

    End Class
End Namespace
