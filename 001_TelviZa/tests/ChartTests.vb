Imports System.Reflection
Imports TelviZa
Imports TelviZa.Core
Imports TelviZa.UI

''' <summary>
''' The chart above the log: it plots App.Data, and a range marked with the mouse is handed to the
''' main window as the first and last index of the entries in it (-1 for none).
''' </summary>
Public Class ChartTests
    Implements IDisposable

    Private ReadOnly OldData As DataStore = App.Data
    Private ReadOnly Window As New Form With {.ClientSize = New Size(400, 200)}
    Private ReadOnly Chart As New ChartControl With {.Dock = DockStyle.Fill}
    Private ReadOnly Raised As New List(Of DetailsViewChangedEventArgs)

    Public Sub New()
        If App.L.AllKeys.Count = 0 Then
            Using Stream As Stream = GetType(App).Assembly.GetManifestResourceStream("TelviZa.DMMTool.loc")
                App.L.Load(Stream)
            End Using
        End If
        ' Ten readings, one a second.
        App.Data = New DataStore
        Dim Start As New Date(2026, 12, 15, 10, 0, 0)
        For I As Integer = 0 To 9
            App.Data.AddEntry(New DataStore.DataEntry With {.DateTime = Start.AddSeconds(I), .Value = I, .UnitValue = I, .Unit = "V"})
        Next
        Window.Controls.Add(Chart)
        AddHandler Chart.DetailsViewChanged, Sub(sender, e) Raised.Add(e)
        Window.Show()
        Chart.SetText()
        Chart.Update()
        Chart.Refresh()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
        App.Data = OldData
    End Sub

    Private Sub Drag(FromX As Integer, ToX As Integer)
        Dim Y As Integer = Chart.Height \ 2
        Invoke("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, FromX, Y, 0))
        Invoke("OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, ToX, Y, 0))
        Invoke("OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, ToX, Y, 0))
    End Sub

    Private Sub Invoke(Name As String, e As MouseEventArgs)
        GetType(ChartControl).GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Chart, New Object() {e})
    End Sub

    ''' <summary>
    ''' A drag across the whole chart marks every entry; one across its right half marks the later
    ''' entries up to the last, whichever way the mouse runs.
    ''' </summary>
    <Fact>
    Public Sub MarkedRangeGivesTheIndexesOfItsEntries()
        Drag(0, Chart.Width - 1)
        Assert.Equal(0, Raised.Last.StartIndex)
        Assert.Equal(9, Raised.Last.EndIndex)

        Drag(Chart.Width - 1, Chart.Width \ 2)
        Dim Right As DetailsViewChangedEventArgs = Raised.Last
        Assert.InRange(Right.StartIndex, 3, 7)
        Assert.Equal(9, Right.EndIndex)
        Drag(Chart.Width \ 2, Chart.Width - 1)
        Assert.Equal(Right.StartIndex, Raised.Last.StartIndex)
        Assert.Equal(Right.EndIndex, Raised.Last.EndIndex)
    End Sub

    ''' <summary>
    ''' A click without a drag, and a range that holds no entry, clear the mark: both indexes are
    ''' negative.
    ''' </summary>
    <Fact>
    Public Sub ClickOrEmptyRangeClearsTheMark()
        Drag(0, Chart.Width - 1)
        Drag(Chart.Width \ 2, Chart.Width \ 2 + 1)
        Assert.True(Raised.Last.StartIndex < 0 AndAlso Raised.Last.EndIndex < 0)

        App.Data.Clear()
        Chart.Update()
        Chart.Refresh()
        Drag(0, Chart.Width - 1)
        Assert.True(Raised.Last.StartIndex < 0 AndAlso Raised.Last.EndIndex < 0)
    End Sub
End Class
