Imports TelviZa
Imports TelviZa.Core

''' <summary>
''' The tests use real DataStore instances; the shared constructor loads the localized strings once,
''' because the CSV and TXT headers are read through App.L.
''' </summary>
Public Class DataStoreTests
    Shared Sub New()
        ' Skips loading if another test class has already filled App.L.
        If App.L.AllKeys.Count > 0 Then Return
        Using Stream As Stream = GetType(DataStore).Assembly.GetManifestResourceStream("TelviZa.DMMTool.loc")
            App.L.Load(Stream)
        End Using
    End Sub

    Private Shared Function Entry(At As Date, Value As Double, Range As String, Unit As String, UnitValue As Double) As DataStore.DataEntry
        ' Value is in range units and UnitValue in base units, so 12.5 with range "m" goes with
        ' 0.0125.
        Return New DataStore.DataEntry With {.DateTime = At, .Value = Value, .Range = Range, .Unit = Unit, .UnitValue = UnitValue}
    End Function

    ''' <summary>Three readings: 12.5 mV, an overload and 1.25 V with a secondary 50 Hz.</summary>
    Private Shared Function SampleStore(Start As Date) As DataStore
        Dim Store As New DataStore
        Store.AddEntry(Entry(Start, 12.5, "m", "V", 0.0125))
        ' An overload is held as positive infinity in both Value and UnitValue, with an empty
        ' range.
        Store.AddEntry(Entry(Start.AddSeconds(1), Double.PositiveInfinity, "", "V", Double.PositiveInfinity))
        Dim Third As DataStore.DataEntry = Entry(Start.AddSeconds(2), 1.25, "", "V", 1.25)
        Third.HasSecondary = True
        Third.SecValue = 50
        Third.SecUnitValue = 50
        Third.SecRange = ""
        Third.SecUnit = "Hz"
        Store.AddEntry(Third)
        Return Store
    End Function

    <Fact>
    Public Sub XmlRoundTripBringsBackEveryField()
        ' The 123 milliseconds check that saving keeps sub-second time.
        Dim Start As New Date(2026, 12, 15, 10, 0, 0, 123)
        Dim Saved As DataStore = SampleStore(Start)
        Dim File As String = Path.GetTempFileName
        Try
            Saved.SaveAsXml(File)
            Dim Loaded As New DataStore
            ' This extra entry shows that loading replaces the store's content: the counts must
            ' match the three saved entries.
            Loaded.AddEntry(Entry(Start, 9, "", "A", 9))
            Loaded.LoadFromXml(File)

            Assert.Equal(Saved.Count, Loaded.Count)
            For I As Integer = 0 To Saved.Count - 1
                Dim A As DataStore.DataEntry = Saved(I), B As DataStore.DataEntry = Loaded(I)
                Assert.Equal(A.DateTime, B.DateTime)
                Assert.Equal(A.Value, B.Value)
                Assert.Equal(A.UnitValue, B.UnitValue)
                Assert.Equal(A.Range, B.Range)
                Assert.Equal(A.Unit, B.Unit)
                Assert.Equal(A.HasSecondary, B.HasSecondary)
                Assert.Equal(A.SecValue, B.SecValue)
                Assert.Equal(A.SecUnit, B.SecUnit)
            Next
            Assert.True(Loaded.ContainsSecondary)
            ' Max is the overload's infinity, so it has to come back as infinity.
            Assert.Equal(Saved.Max, Loaded.Max)
            Assert.Equal(Saved.MinOccoured, Loaded.MinOccoured)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub LoadFromXmlKeepsTheStoreWhenTheFileIsNoLog()
        Dim Store As DataStore = SampleStore(Date.Now)
        Dim File As String = Path.GetTempFileName
        Try
            ' Well-formed XML with a different root: loading must throw and leave the three
            ' entries as they were.
            IO.File.WriteAllText(File, "<Other><Entry DateTime=""x"" /></Other>")
            Assert.ThrowsAny(Of Exception)(Sub() Store.LoadFromXml(File))
            Assert.Equal(3, Store.Count)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub CsvAndTxtHoldTheLogColumns()
        Dim Start As New Date(2026, 12, 15, 10, 0, 0)
        Dim Store As DataStore = SampleStore(Start)
        Dim File As String = Path.GetTempFileName
        Try
            ' The separator comes from App.SCul, so the CSV columns follow that culture.
            Dim Sep As String = App.SCul.TextInfo.ListSeparator
            Store.SaveAsCsv(File)
            Dim Csv As String() = IO.File.ReadAllLines(File)
            ' One header line plus one line for each of the three entries.
            Assert.Equal(4, Csv.Length)
            Assert.Equal(String.Join(Sep, {App.L("MainForm.Log.Index"), App.L("MainForm.Log.Time"), App.L("MainForm.Log.Value"), App.L("MainForm.Log.Unit"), App.L("MainForm.Log.Value"), App.L("MainForm.Log.Unit")}), Csv(0))
            ' The index is zero-based, the overload is written as ∞, and an entry with no
            ' secondary reading ends in two empty columns.
            Assert.Equal(String.Join(Sep, {"1", Start.AddSeconds(1).ToString(App.SCul), "∞", "V", "", ""}), Csv(2))

            Store.SaveAsTxt(File)
            Dim Txt As String() = IO.File.ReadAllLines(File)
            Assert.Equal(4, Txt.Length)
            ' TXT is tab-separated, and its unit column joins range and unit, as in "mV".
            Assert.Equal(String.Join(vbTab, {"0", Start.ToString(App.SCul), 12.5.ToString(App.SCul), "mV", "", ""}), Txt(1))
            Assert.Equal(String.Join(vbTab, {"2", Start.AddSeconds(2).ToString(App.SCul), 1.25.ToString(App.SCul), "V", "50", "Hz"}), Txt(3))
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub LoadFromP4075ReadsTheMetersLogFile()
        Dim File As String = Path.GetTempFileName
        Try
            ' The test expects entries spaced by the header interval, so the second reading is
            ' dated 10:00:05; "0700.0000V" is expected to load as infinity.
            IO.File.WriteAllLines(File, {"SN: 40751234", "Main Function: VOLT DC MV", "Interval: 00005", "Time: 2026-12-15 10-00-00",
                                         "Index      Value", "         1 0123.4567V", "         2 0700.0000V"})
            Dim Store As New DataStore
            ' The loaded file replaces this entry, so only the file's two readings remain.
            Store.AddEntry(Entry(Date.Now, 9, "", "A", 9))
            Store.LoadFromP4075(File)
            Assert.Equal(2, Store.Count)
            Assert.Equal(New Date(2026, 12, 15, 10, 0, 5), Store(1).DateTime)
            Assert.Equal("m", Store(0).Range)
            Assert.Equal(123.4567 * 1000, Store(0).Value, 6)
            Assert.Equal(Double.PositiveInfinity, Store(1).UnitValue)
        Finally
            IO.File.Delete(File)
        End Try
    End Sub

    <Fact>
    Public Sub StatisticsAreInBaseUnits()
        Dim Start As Date = Date.Now.AddMinutes(-5)
        Dim Store As New DataStore
        ' An empty store reports NaN, not zero.
        Assert.True(Double.IsNaN(Store.Min))
        Store.AddEntry(Entry(Start, 2, "m", "V", 0.002))
        Store.AddEntry(Entry(Start.AddSeconds(10), 8, "", "V", 8))
        Store.AddEntry(Entry(Start.AddSeconds(200), 1, "", "V", 1))
        ' The infinite reading sets Max and MaxOccoured but is left out of MaxNotInf and Average:
        ' (0.002 + 8 + 1 + 3) / 4 = 3.0005.
        Store.AddEntry(Entry(Start.AddSeconds(230), Double.PositiveInfinity, "", "V", Double.PositiveInfinity))
        Store.AddEntry(Entry(Start.AddSeconds(250), 3, "", "V", 3))

        Assert.Equal(0.002, Store.Min)
        Assert.Equal(Start, Store.MinOccoured)
        Assert.Equal(Double.PositiveInfinity, Store.Max)
        Assert.Equal(Start.AddSeconds(230), Store.MaxOccoured)
        Assert.Equal(8, Store.MaxNotInf)
        Assert.Equal((0.002 + 8 + 1 + 3) / 4, Store.Average, 9)
        ' Only the readings of the last 60 seconds before the last one: 1 V and 3 V.
        Assert.Equal(2, Store.Average1Min, 9)
        Assert.False(Store.ContainsSecondary)

        ' Clear also resets the statistics to NaN.
        Store.Clear()
        Assert.Equal(0, Store.Count)
        Assert.True(Double.IsNaN(Store.Max))
    End Sub

    <Fact>
    Public Sub GetRegionDataTakesBothEnds()
        Dim Store As DataStore = SampleStore(Date.Now)
        ' Both ends are inclusive: indexes 1 to 2 give two entries, and Assert.Same shows the
        ' entries are shared rather than copied.
        Dim Region As DataStore = Store.GetRegionData(1, 2)
        Assert.Equal(2, Region.Count)
        Assert.Same(Store(1), Region(0))
        Assert.True(Region.ContainsSecondary)
        Assert.Equal(1.25, Region.MaxNotInf)
    End Sub

    <Fact>
    Public Sub AddEntryCopiesTheFramesValues()
        Dim Frame As New Devices.TelviZa_4000(New Byte() {})
        Frame.Primary.Value = 4.7
        Frame.Primary.Range = "k"
        Frame.Primary.Unit = "Ω"
        Frame.Primary.UnitValue = 4700
        Frame.Secondary.IsSet = True
        Frame.Secondary.Value = 20
        Frame.Secondary.Unit = "°C"
        Dim Before As Date = Date.Now
        Dim Store As New DataStore
        Store.AddEntry(Frame)
        ' Changing the frame after AddEntry must not reach the stored 4700, so the values were
        ' copied.
        Frame.Primary.UnitValue = 1

        ' The timestamp is taken when the entry is added, not from the frame.
        Assert.InRange(Store(0).DateTime, Before, Date.Now)
        Assert.Equal(4700, Store(0).UnitValue)
        Assert.Equal("kΩ", Store(0).Range & Store(0).Unit)
        Assert.Equal("20°C", Store(0).SecValue.ToString(App.ICul) & Store(0).SecUnit)
        Assert.True(Store.ContainsSecondary)
    End Sub

    <Fact>
    Public Sub UnitValueToStringPicksThePrefix()
        ' 0.0125 V is shown with F3 as 12.5 mV, zero keeps the base unit, and NaN gives the
        ' placeholder "-.---".
        Assert.Equal(12.5.ToString("F3", App.SCul) & " mV", DataStore.UnitValueToString(0.0125, "V", -3))
        Assert.Equal(0.ToString("F3", App.SCul) & " A", DataStore.UnitValueToString(0, "A", -3))
        Assert.Equal("-.---", DataStore.UnitValueToString(Double.NaN, "V", -3))
        ' ValueToString uses the default number format and joins range and unit.
        Assert.Equal(12.5.ToString(App.SCul) & " mV", DataStore.ValueToString(12.5, "m", "V"))
    End Sub
End Class
