Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace TelviZa.UI
	''' <summary>
	''' Plots the values of the log (App.Data) in base units against their time. Dragging the mouse
	''' across the plot marks a range and raises DetailsViewChanged with the first and last index of
	''' the entries in it; a click without a drag, or a range without entries, clears the mark and
	''' raises it with -1 for both.
	''' </summary>
	<ComVisible(False)> _
	Friend NotInheritable Class ChartControl
		Inherits Control

		Friend Event DetailsViewChanged(ByVal sender As Object, ByVal e As DetailsViewChangedEventArgs)

		''' <summary>
		''' The window that shows the chart.
		''' </summary>
		Friend Form As Form
		''' <summary>
		''' Set when the log was replaced as a whole. The next Update then drops the marked range.
		''' </summary>
		Friend ForceRedraw As Boolean

		Private Shared ReadOnly PlotPen As Pen = New Pen(Color.FromArgb(&HFF184797), 1)
		Private Shared ReadOnly GridPen As Pen = New Pen(Color.FromArgb(220, 220, 220), 1)
		Private Shared ReadOnly MarkBrush As SolidBrush = New SolidBrush(Color.FromArgb(64, SystemColors.Highlight))
		Private Shared ReadOnly TextBrush As SolidBrush = New SolidBrush(SystemColors.WindowText)

		Private TimeText As String = ""
		Private ValueText As String = ""
		Private Data As TelviZa.Core.DataStore
		Private DataCount As Integer
		' The plot as last painted, to turn mouse positions into times.
		Private PlotArea As Rectangle
		Private FirstTime, LastTime As Date
		' The marked entries, -1 when none are marked; the drag in pixels while the mouse is down.
		Private MarkFirst As Integer = -1
		Private MarkLast As Integer = -1
		Private Dragging As Boolean
		Private DragStartX, DragEndX As Integer

		Friend Sub New()
			SetStyle(ControlStyles.AllPaintingInWmPaint _
				Or ControlStyles.OptimizedDoubleBuffer _
				Or ControlStyles.ResizeRedraw _
				Or ControlStyles.UserPaint, _
				True)
			BackColor = SystemColors.Window
			Font = Helper.DefaultFont
		End Sub

		Friend Sub SetText()
			TimeText = App.L("MainForm.Log.Time")
			ValueText = App.L("MainForm.Log.Value")
			Invalidate()
		End Sub

		''' <summary>
		''' Reads App.Data again and replots it. Only the drawing is refreshed, as Control.Update does,
		''' when the log is the same store with more entries; a replaced, cleared or shortened log drops
		''' the marked range.
		''' </summary>
		Friend Shadows Sub Update()
			Dim Count As Integer = If(App.Data Is Nothing, 0, App.Data.Count)
			If ForceRedraw OrElse Not App.Data Is Data OrElse Count < DataCount Then
				MarkFirst = -1
				MarkLast = -1
			End If
			ForceRedraw = False
			Data = App.Data
			DataCount = Count
			Invalidate()
		End Sub

		Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
			MyBase.OnPaint(e)
			Dim g As Graphics = e.Graphics
			g.Clear(BackColor)

			Dim LineHeight As Integer = CInt(Math.Ceiling(Font.GetHeight(g)))
			Dim MinValue As Double = Double.PositiveInfinity
			Dim MaxValue As Double = Double.NegativeInfinity
			Dim Unit As String = ""
			Dim Count As Integer = 0
			If Data IsNot Nothing Then Count = Data.Count
			For I As Integer = 0 To Count - 1
				Dim Entry As TelviZa.Core.DataStore.DataEntry = Data(I)
				Unit = Entry.Unit
				If App.IsNumeric(Entry.UnitValue) Then
					MinValue = Math.Min(MinValue, Entry.UnitValue)
					MaxValue = Math.Max(MaxValue, Entry.UnitValue)
				End If
			Next
			' Without a finite value the value axis runs from 0 to 1; a flat log gets a margin around
			' its value.
			If MinValue > MaxValue Then
				MinValue = 0
				MaxValue = 1
			ElseIf MinValue = MaxValue Then
				Dim Margin As Double = If(MinValue = 0, 1, Math.Abs(MinValue) / 10)
				MinValue -= Margin
				MaxValue += Margin
			End If

			Dim MaxText As String = TelviZa.Core.DataStore.UnitValueToString(MaxValue, Unit, -3)
			Dim MinText As String = TelviZa.Core.DataStore.UnitValueToString(MinValue, Unit, -3)
			Dim AxisWidth As Integer = CInt(Math.Ceiling(Math.Max(g.MeasureString(MaxText, Font).Width, g.MeasureString(MinText, Font).Width)))
			PlotArea = Rectangle.FromLTRB(Helper.IPadX + AxisWidth + Helper.IPadX, Helper.IPadY + LineHeight, _
				ClientSize.Width - Helper.IPadX * 2, ClientSize.Height - Helper.IPadY - LineHeight * 2)
			If PlotArea.Width <= 0 OrElse PlotArea.Height <= 0 Then Return

			' Axes and their text: the value axis with its name and unit at the top, the time axis with
			' the first and last time below it.
			g.DrawString(ValueText & If(Unit = "", "", " [" & Unit & "]"), Font, TextBrush, PlotArea.Left, Helper.IPadY \ 2)
			g.DrawString(MaxText, Font, TextBrush, PlotArea.Left - Helper.IPadX - g.MeasureString(MaxText, Font).Width, PlotArea.Top - LineHeight \ 2)
			g.DrawString(MinText, Font, TextBrush, PlotArea.Left - Helper.IPadX - g.MeasureString(MinText, Font).Width, PlotArea.Bottom - LineHeight \ 2)
			For I As Integer = 1 To 3
				Dim Y As Integer = PlotArea.Top + PlotArea.Height * I \ 4
				g.DrawLine(GridPen, PlotArea.Left, Y, PlotArea.Right, Y)
			Next
			g.DrawRectangle(SystemPens.ControlDark, PlotArea)
			Dim TimeSize As SizeF = g.MeasureString(TimeText, Font)
			g.DrawString(TimeText, Font, TextBrush, PlotArea.Left + (PlotArea.Width - TimeSize.Width) / 2, PlotArea.Bottom + LineHeight)
			If Count = 0 Then Return

			FirstTime = Data(0).DateTime
			LastTime = Data(Count - 1).DateTime
			Dim TimeFormat As String = App.L("DateTimeFormat")
			Dim FirstText As String = FirstTime.ToString(TimeFormat, App.SCul)
			Dim LastText As String = LastTime.ToString(TimeFormat, App.SCul)
			g.DrawString(FirstText, Font, TextBrush, PlotArea.Left, PlotArea.Bottom + 2)
			If Count > 1 Then g.DrawString(LastText, Font, TextBrush, PlotArea.Right - g.MeasureString(LastText, Font).Width, PlotArea.Bottom + 2)

			' The marked range, or the range being dragged.
			If Dragging Then
				g.FillRectangle(MarkBrush, Math.Min(DragStartX, DragEndX), PlotArea.Top, Math.Abs(DragEndX - DragStartX), PlotArea.Height)
			ElseIf MarkFirst >= 0 AndAlso MarkLast < Count Then
				Dim X1 As Integer = TimeToX(Data(MarkFirst).DateTime)
				Dim X2 As Integer = TimeToX(Data(MarkLast).DateTime)
				g.FillRectangle(MarkBrush, X1 - 1, PlotArea.Top, X2 - X1 + 2, PlotArea.Height)
			End If

			' The values; an overflow is drawn at the edge it leaves the plot by, NaN breaks the line.
			g.SetClip(PlotArea)
			g.SmoothingMode = SmoothingMode.AntiAlias
			Dim Points As New List(Of PointF)
			For I As Integer = 0 To Count - 1
				Dim Entry As TelviZa.Core.DataStore.DataEntry = Data(I)
				If Double.IsNaN(Entry.UnitValue) Then
					DrawLine(g, Points)
					Continue For
				End If
				Dim V As Double = Math.Max(MinValue, Math.Min(MaxValue, Entry.UnitValue))
				Dim Y As Single = CSng(PlotArea.Bottom - (V - MinValue) / (MaxValue - MinValue) * PlotArea.Height)
				Points.Add(New PointF(TimeToX(Entry.DateTime), Y))
			Next
			DrawLine(g, Points)
			g.ResetClip()
		End Sub

		Private Shared Sub DrawLine(ByVal g As Graphics, ByVal Points As List(Of PointF))
			If Points.Count = 1 Then
				g.FillRectangle(PlotPen.Brush, Points(0).X - 1, Points(0).Y - 1, 3, 3)
			ElseIf Points.Count > 1 Then
				g.DrawLines(PlotPen, Points.ToArray())
			End If
			Points.Clear()
		End Sub

		''' <summary>
		''' A single entry stands in the middle of the time axis.
		''' </summary>
		Private Function TimeToX(ByVal Time As Date) As Integer
			Dim Span As Double = (LastTime - FirstTime).TotalMilliseconds
			If Span <= 0 Then Return PlotArea.Left + PlotArea.Width \ 2
			Return PlotArea.Left + CInt((Time - FirstTime).TotalMilliseconds / Span * PlotArea.Width)
		End Function

		Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
			MyBase.OnMouseDown(e)
			If e.Button <> MouseButtons.Left Then Return
			Dragging = True
			DragStartX = e.X
			DragEndX = e.X
			Invalidate()
		End Sub

		Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
			MyBase.OnMouseMove(e)
			If Not Dragging Then Return
			DragEndX = e.X
			Invalidate()
		End Sub

		''' <summary>
		''' Marks the entries whose time lies between the two ends of the drag. A drag of less than 3
		''' pixels is a click and clears the mark.
		''' </summary>
		Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
			MyBase.OnMouseUp(e)
			If Not Dragging Then Return
			Dragging = False
			DragEndX = e.X
			MarkFirst = -1
			MarkLast = -1
			If Math.Abs(DragEndX - DragStartX) >= 3 AndAlso Data IsNot Nothing Then
				Dim Left As Integer = Math.Min(DragStartX, DragEndX)
				Dim Right As Integer = Math.Max(DragStartX, DragEndX)
				For I As Integer = 0 To Data.Count - 1
					Dim X As Integer = TimeToX(Data(I).DateTime)
					If X >= Left AndAlso X <= Right Then
						If MarkFirst < 0 Then MarkFirst = I
						MarkLast = I
					End If
				Next
			End If
			Invalidate()
			RaiseEvent DetailsViewChanged(Me, New DetailsViewChangedEventArgs(MarkFirst, MarkLast))
		End Sub
	End Class
End Namespace
