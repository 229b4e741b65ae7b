Imports System.Xml

Namespace TelviZa.Core
  ''' <summary>
  ''' The log of readings: one DataEntry per logged frame, the statistics the main window shows (all
  ''' in base units) and the log files (XML, which LoadFromXml reads back whole, CSV and TXT).
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend Class DataStore

    ''' <summary>
    ''' One logged reading. Value and Range are the displayed number and its prefix ("m", "k", ...),
    ''' UnitValue the same reading in the base unit. The Sec* fields hold the secondary value, when
    ''' HasSecondary is set.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> Friend Class DataEntry
      Friend DateTime As Date
      Friend Value As Double
      Friend UnitValue As Double
      Friend Range As String = ""
      Friend Unit As String = ""
      Friend HasSecondary As Boolean
      Friend SecValue As Double
      Friend SecUnitValue As Double
      Friend SecRange As String = ""
      Friend SecUnit As String = ""
    End Class

    Private ReadOnly Entries As New List(Of DataEntry)
    Private _Min, _Max, _MaxNotInf, _Sum As Double
    Private _SumCount, _ValueCount As Integer
    Private _MinOccoured, _MaxOccoured As Date
    Private _ContainsSecondary As Boolean

    Friend Sub New()
      Clear()
    End Sub

#Region "Entries"
    ''' <summary>
    ''' Logs a frame with the current time.
    ''' </summary>
    Friend Sub AddEntry(ByVal Frame As Devices.Device)
      Dim Entry As New DataEntry With {.DateTime = Date.Now, .Value = Frame.Primary.Value, .UnitValue = Frame.Primary.UnitValue, .Range = Frame.Primary.Range, .Unit = Frame.Primary.Unit}
      If Frame.Secondary.IsSet Then
        Entry.HasSecondary = True
        Entry.SecValue = Frame.Secondary.Value
        Entry.SecUnitValue = Frame.Secondary.UnitValue
        Entry.SecRange = Frame.Secondary.Range
        Entry.SecUnit = Frame.Secondary.Unit
      End If
      AddEntry(Entry)
    End Sub

    Friend Sub AddEntry(ByVal Entry As DataEntry)
      SyncLock Entries
        Entries.Add(Entry)
        If Entry.HasSecondary Then _ContainsSecondary = True
        ' NaN is neither a minimum nor a maximum. Infinity counts for Max but not for MaxNotInf and
        ' the averages.
        If Double.IsNaN(Entry.UnitValue) Then Return
        _ValueCount += 1
        If _ValueCount = 1 OrElse Entry.UnitValue < _Min Then
          _Min = Entry.UnitValue
          _MinOccoured = Entry.DateTime
        End If
        If _ValueCount = 1 OrElse Entry.UnitValue > _Max Then
          _Max = Entry.UnitValue
          _MaxOccoured = Entry.DateTime
        End If
        If App.IsNumeric(Entry.UnitValue) Then
          If Entry.UnitValue > _MaxNotInf Then _MaxNotInf = Entry.UnitValue
          _Sum += Entry.UnitValue
          _SumCount += 1
        End If
      End SyncLock
    End Sub

    Friend ReadOnly Property Count() As Integer
      Get
        Return Entries.Count
      End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal Index As Integer) As DataEntry
      Get
        Return Entries(Index)
      End Get
    End Property

    Friend Sub Clear()
      SyncLock Entries
        Entries.Clear()
        _Min = Double.PositiveInfinity
        _Max = Double.NegativeInfinity
        _MaxNotInf = Double.NegativeInfinity
        _Sum = 0
        _SumCount = 0
        _ValueCount = 0
        _MinOccoured = Nothing
        _MaxOccoured = Nothing
        _ContainsSecondary = False
      End SyncLock
    End Sub

    ''' <summary>
    ''' A new store with the entries from First to Last, both included.
    ''' </summary>
    Friend Function GetRegionData(ByVal First As Integer, ByVal Last As Integer) As DataStore
      Dim Result As New DataStore
      For I As Integer = First To Last
        Result.AddEntry(Entries(I))
      Next
      Return Result
    End Function
#End Region

#Region "Statistics"
    ''' <summary>
    ''' The smallest value in base units, NaN while the store holds no value.
    ''' </summary>
    Friend ReadOnly Property Min() As Double
      Get
        If _ValueCount = 0 Then Return Double.NaN
        Return _Min
      End Get
    End Property

    ''' <summary>
    ''' The largest value in base units; positive infinity when an overload was logged.
    ''' </summary>
    Friend ReadOnly Property Max() As Double
      Get
        If _ValueCount = 0 Then Return Double.NaN
        Return _Max
      End Get
    End Property

    ''' <summary>
    ''' The largest finite value in base units.
    ''' </summary>
    Friend ReadOnly Property MaxNotInf() As Double
      Get
        If _SumCount = 0 Then Return Double.NaN
        Return _MaxNotInf
      End Get
    End Property

    ''' <summary>
    ''' The average of all finite values in base units.
    ''' </summary>
    Friend ReadOnly Property Average() As Double
      Get
        If _SumCount = 0 Then Return Double.NaN
        Return _Sum / _SumCount
      End Get
    End Property

    ''' <summary>
    ''' The average of the finite values logged within the 60 seconds up to the last entry.
    ''' </summary>
    Friend ReadOnly Property Average1Min() As Double
      Get
        SyncLock Entries
          If Entries.Count = 0 Then Return Double.NaN
          Dim Limit As Date = Entries(Entries.Count - 1).DateTime.AddSeconds(-60)
          Dim Sum As Double, Cnt As Integer
          For I As Integer = Entries.Count - 1 To 0 Step -1
            If Entries(I).DateTime < Limit Then Exit For
            If App.IsNumeric(Entries(I).UnitValue) Then
              Sum += Entries(I).UnitValue
              Cnt += 1
            End If
          Next
          If Cnt = 0 Then Return Double.NaN
          Return Sum / Cnt
        End SyncLock
      End Get
    End Property

    Friend ReadOnly Property MinOccoured() As Date
      Get
        Return _MinOccoured
      End Get
    End Property

    Friend ReadOnly Property MaxOccoured() As Date
      Get
        Return _MaxOccoured
      End Get
    End Property

    Friend ReadOnly Property ContainsSecondary() As Boolean
      Get
        Return _ContainsSecondary
      End Get
    End Property
#End Region

#Region "Formatting"
    ''' <summary>
    ''' A displayed value with its prefix and unit, e.g. "12.5 mV".
    ''' </summary>
    Friend Shared Function ValueToString(ByVal Value As Double, ByVal Range As String, ByVal Unit As String) As String
      Return Value.ToString(App.SCul) & " " & Range & Unit
    End Function

    ''' <summary>
    ''' A value in base units with the prefix that fits its size and -Digits decimals (every
    ''' caller gives -3: three decimals). Example: 0.0125 V gives "12.500 mV". NaN gives "-.---".
    ''' </summary>
    Friend Shared Function UnitValueToString(ByVal UnitValue As Double, ByVal Unit As String, ByVal Digits As Integer) As String
      If Double.IsNaN(UnitValue) Then Return "-.---"
      If Double.IsInfinity(UnitValue) Then Return If(UnitValue > 0, "∞ ", "-∞ ") & Unit
      Dim Prefixes As String() = {"n", "µ", "m", "", "k", "M", "G"}
      Dim Exp As Integer = 0
      If UnitValue <> 0 Then Exp = CInt(Math.Floor(Math.Log10(Math.Abs(UnitValue)) / 3)) * 3
      Exp = Math.Max(-9, Math.Min(9, Exp))
      Dim Scaled As Double = UnitValue / Math.Pow(10, Exp)
      Return Scaled.ToString("F" & (-Digits).ToString(App.ICul), App.SCul) & " " & Prefixes(Exp \ 3 + 3) & Unit
    End Function
#End Region

#Region "Files"
    ''' <summary>
    ''' Writes every entry with all its fields, so LoadFromXml brings the store back whole.
    ''' </summary>
    Friend Sub SaveAsXml(ByVal Filename As String)
      Dim XmlSettings As New XmlWriterSettings With {.Indent = True, .Encoding = New System.Text.UTF8Encoding(False)}
      SyncLock Entries
        Using Writer As XmlWriter = XmlWriter.Create(Filename, XmlSettings)
          Writer.WriteStartDocument()
          Writer.WriteStartElement("DataStore")
          Writer.WriteAttributeString("Version", "1")
          For Each Entry As DataEntry In Entries
            Writer.WriteStartElement("Entry")
            Writer.WriteAttributeString("DateTime", XmlConvert.ToString(Entry.DateTime, XmlDateTimeSerializationMode.RoundtripKind))
            Writer.WriteAttributeString("Value", XmlConvert.ToString(Entry.Value))
            Writer.WriteAttributeString("UnitValue", XmlConvert.ToString(Entry.UnitValue))
            Writer.WriteAttributeString("Range", Entry.Range)
            Writer.WriteAttributeString("Unit", Entry.Unit)
            If Entry.HasSecondary Then
              Writer.WriteAttributeString("SecValue", XmlConvert.ToString(Entry.SecValue))
              Writer.WriteAttributeString("SecUnitValue", XmlConvert.ToString(Entry.SecUnitValue))
              Writer.WriteAttributeString("SecRange", Entry.SecRange)
              Writer.WriteAttributeString("SecUnit", Entry.SecUnit)
            End If
            Writer.WriteEndElement()
          Next
          Writer.WriteEndElement()
          Writer.WriteEndDocument()
        End Using
      End SyncLock
    End Sub

    ''' <summary>
    ''' Replaces the entries with those of a file written by SaveAsXml. The store stays unchanged
    ''' when the file cannot be read.
    ''' </summary>
    Friend Sub LoadFromXml(ByVal Filename As String)
      Dim Doc As New XmlDocument
      Doc.Load(Filename)
      If Doc.DocumentElement Is Nothing OrElse Doc.DocumentElement.Name <> "DataStore" Then Throw New InvalidOperationException("Invalid log file")
      Dim Loaded As New List(Of DataEntry)
      For Each Node As XmlElement In Doc.DocumentElement.GetElementsByTagName("Entry")
        Dim Entry As New DataEntry With {.DateTime = XmlConvert.ToDateTime(Node.GetAttribute("DateTime"), XmlDateTimeSerializationMode.RoundtripKind), _
          .Value = XmlConvert.ToDouble(Node.GetAttribute("Value")), .UnitValue = XmlConvert.ToDouble(Node.GetAttribute("UnitValue")), _
          .Range = Node.GetAttribute("Range"), .Unit = Node.GetAttribute("Unit")}
        If Node.HasAttribute("SecUnitValue") Then
          Entry.HasSecondary = True
          Entry.SecValue = XmlConvert.ToDouble(Node.GetAttribute("SecValue"))
          Entry.SecUnitValue = XmlConvert.ToDouble(Node.GetAttribute("SecUnitValue"))
          Entry.SecRange = Node.GetAttribute("SecRange")
          Entry.SecUnit = Node.GetAttribute("SecUnit")
        End If
        Loaded.Add(Entry)
      Next
      Clear()
      For Each Entry As DataEntry In Loaded
        AddEntry(Entry)
      Next
    End Sub

    ''' <summary>
    ''' Replaces the entries with those of a log file written by the TelviZa 4075.
    ''' </summary>
    Friend Sub LoadFromP4075(ByVal Filename As String)
      Clear()
      Devices.TelviZa_4075.LoadDeviceFile(Filename, Me)
    End Sub

    ''' <summary>
    ''' The log's columns (index, time, value, prefix and unit, and the secondary pair when the log
    ''' has one), separated by the list separator of the current culture.
    ''' </summary>
    Friend Sub SaveAsCsv(ByVal Filename As String)
      Dim Sep As String = App.SCul.TextInfo.ListSeparator
      WriteText(Filename, Sep, Function(Text As String) If(Text.Contains(Sep) OrElse Text.Contains(""""), """" & Text.Replace("""", """""") & """", Text))
    End Sub

    ''' <summary>
    ''' The log's columns separated by tabs, as the log shows them.
    ''' </summary>
    Friend Sub SaveAsTxt(ByVal Filename As String)
      WriteText(Filename, ControlChars.Tab, Function(Text As String) Text)
    End Sub

    Private Sub WriteText(ByVal Filename As String, ByVal Sep As String, ByVal Quote As Func(Of String, String))
      SyncLock Entries
        Using Writer As New IO.StreamWriter(Filename, False, New System.Text.UTF8Encoding(True))
          Dim Header As New List(Of String) From {App.L("MainForm.Log.Index"), App.L("MainForm.Log.Time"), App.L("MainForm.Log.Value"), App.L("MainForm.Log.Unit")}
          If _ContainsSecondary Then Header.AddRange(New String() {App.L("MainForm.Log.Value"), App.L("MainForm.Log.Unit")})
          Writer.WriteLine(String.Join(Sep, Header.Select(Quote).ToArray))
          For I As Integer = 0 To Entries.Count - 1
            Dim Entry As DataEntry = Entries(I)
            Dim Fields As New List(Of String) From {I.ToString(App.SCul), Entry.DateTime.ToString(App.SCul), If(Double.IsInfinity(Entry.Value), "∞", Entry.Value.ToString(App.SCul)), Entry.Range & Entry.Unit}
            If _ContainsSecondary Then
              If Entry.HasSecondary Then
                Fields.AddRange(New String() {If(Double.IsInfinity(Entry.SecValue), "∞", Entry.SecValue.ToString(App.SCul)), Entry.SecRange & Entry.SecUnit})
              Else
                Fields.AddRange(New String() {"", ""})
              End If
            End If
            Writer.WriteLine(String.Join(Sep, Fields.Select(Quote).ToArray))
          Next
        End Using
      End SyncLock
    End Sub
#End Region

  End Class

End Namespace
