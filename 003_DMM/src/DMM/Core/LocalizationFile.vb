' Holds localized strings in a hashtable keyed as "language.key". Load reads them from UTF-8 lines
' of the form key, tab, value, where ¶ in a value becomes a line break. Keys that begin with "."
' have an empty language prefix. They form the neutral set that defines the full key list and how
' complete a language is. Lookups use the current Language and fall back to the neutral entry.
' Load must run before any lookup, and each Load replaces all content and resets the language
' cache.
Imports System.Text
Imports System.IO
Imports System.Collections.ObjectModel
Imports System.IO.Compression

Namespace DMM.Core
	Friend NotInheritable Class LocalizationFile
		Private Const KeyIxSeperator As Char = ControlChars.Tab
		Private Const LineSeperator As Char = "¶"
		Private Shared ReadOnly Encoding As Encoding = Encoding.UTF8
		''' <summary>
		''' Keys carry the language prefix, such as "de.TriggerDialogs.Ok", and values are strings.
		''' </summary>
		Private Content As New Hashtable
		Private _Language As String = ""
		Private LanguagesCache() As String

		''' <summary>
		''' Lists neutral keys only, with the leading dot removed, sorted: ".TriggerDialogs.Ok"
		''' becomes "TriggerDialogs.Ok".
		''' </summary>
		Friend ReadOnly Property AllKeys As ReadOnlyCollection(Of String)
			Get
				Dim Result As New List(Of String)(Content.Count)
				For Each Key As String In Content.Keys
					If Not Key.StartsWith(".", StringComparison.Ordinal) Then Continue For
					Key = Key.Substring(Key.IndexOf("."c) + 1)
					If Result.Contains(Key) Then Continue For
					Result.Add(Key)
				Next
				Result.Sort()
				Return New ReadOnlyCollection(Of String)(Result)
			End Get
		End Property

		Friend ReadOnly Property Languages As ReadOnlyCollection(Of String)
			Get
				If LanguagesCache Is Nothing Then
					Dim Result As New List(Of String)
					For Each Key As String In Content.Keys
						' The language is the text before the first dot, so neutral keys add "" to
						' the list.
						Key = Key.Substring(0, Key.IndexOf("."c))
						If Result.Contains(Key) Then Continue For
						Result.Add(Key)
					Next
					Result.Sort()
					' Cached until the next Load. Changing Language does not reset it, since the
					' content stays the same.
					LanguagesCache = Result.ToArray
				End If
				Return New ReadOnlyCollection(Of String)(LanguagesCache)
			End Get
		End Property

		''' <summary>
		''' Fraction of neutral keys that have an entry in the given language: 3 of 4 gives 0.75.
		''' With no neutral keys, 0/0 yields NaN because / divides in floating point.
		''' </summary>
		Friend ReadOnly Property LanguageFinished(ByVal Language As String) As Single
			Get
				Dim Count As Integer
				Dim FoundCount As Integer
				For Each Key As String In Content.Keys
					If Not Key.StartsWith(".", StringComparison.Ordinal) Then Continue For
					Key = Key.Substring(Key.IndexOf("."c) + 1)
					Count += 1
					If Content.ContainsKey(Language & "." & Key) Then FoundCount += 1
				Next
				Return FoundCount / Count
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
				Return Me.Item(Key, _Language, False)
			End Get
		End Property

		Default Friend Overloads ReadOnly Property Item(ByVal Key As String, ByVal Language As String) As String
			Get
				Return Me.Item(Key, Language, False)
			End Get
		End Property

		''' <summary>
		''' With NoFallback, returns the language's entry or Nothing. Otherwise a missing or empty
		''' entry falls back to the neutral one: "fr" lacking "Ok" returns ".Ok", or Nothing if
		''' neither exists.
		''' </summary>
		Default Friend Overloads ReadOnly Property Item(ByVal Key As String, ByVal Language As String, ByVal NoFallback As Boolean) As String
			Get
				If NoFallback Then Return DirectCast(Content(Language & "." & Key), String)
				Dim Result As String = DirectCast(Content(Language & "." & Key), String)
				If Not String.IsNullOrEmpty(Result) Then Return Result
				Return DirectCast(Content("." & Key), String)
			End Get
		End Property

		Friend Sub Load(ByVal Stream As Stream)
			Content.Clear()
			LanguagesCache = Nothing
			Using Reader As New StreamReader(Stream, Encoding)
				While Not Reader.EndOfStream
					Dim Line As String = Reader.ReadLine
					' Splits at the first tab only, so values may contain tabs. Lines without a
					' tab are ignored.
					Dim SeperatorIX As Integer = Line.IndexOf(KeyIxSeperator)
					If SeperatorIX < 0 Then Continue While
					Dim Key As String = Line.Substring(0, SeperatorIX)
					Dim Value As String = Line.Substring(SeperatorIX + 1)
					Value = Value.Replace(LineSeperator, Environment.NewLine)
					' Hashtable.Add throws on a duplicate key, so a repeated key stops the load
					' with the content only partly filled.
					Content.Add(Key, Value)
				End While
			End Using
		End Sub

		Friend Sub Load(ByVal Filename As String)
			Using Source As New FileStream(Filename, FileMode.Open, FileAccess.Read, FileShare.Read, 32768)
				Dim Stream As Stream = Source
				' Only names ending in ".loc.gz" are decompressed. Other files are read as plain
				' text.
				If Filename.EndsWith(".loc.gz", StringComparison.OrdinalIgnoreCase) Then
					Stream = New GZipStream(Stream, CompressionMode.Decompress)
				End If
				Load(Stream)
				Stream.Dispose()
			End Using
		End Sub
	End Class
End Namespace
