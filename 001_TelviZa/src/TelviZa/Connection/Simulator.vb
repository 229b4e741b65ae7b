Imports System.Runtime.InteropServices

Namespace TelviZa.Connection
	''' <summary>
	''' Stands in for a meter, so a model can be tried without one: twice a second a frame of the
	''' chosen device's type carries a DC voltage that swings slowly between 1 V and 2 V.
	''' </summary>
	<ComVisible(False)>
	Friend NotInheritable Class Simulator
		Inherits Connection

		Private Const Interval As Integer = 500

		Private Ticker As Threading.Timer
		Private Started As Date

		Friend Sub New(Form As Form)
			MyBase.New(Form)
		End Sub

		Protected Overrides Sub DoConnect(ConnectionString As String)
			_DeviceName = "Simulator"
			Started = Date.UtcNow
			Ticker = New Threading.Timer(AddressOf Tick, Nothing, Interval, Interval)
		End Sub

		Protected Overrides Sub DoDisconnect()
			If Ticker IsNot Nothing Then
				Ticker.Dispose()
				Ticker = Nothing
			End If
		End Sub

		''' <summary>
		''' The simulated meter takes no commands.
		''' </summary>
		Friend Overrides Sub Write(Data() As Byte)
		End Sub

		''' <summary>
		''' Builds an empty frame of the device's type and sets its primary value.
		''' </summary>
		Private Sub Tick(ByVal State As Object)
			If Not IsConnected Then Return
			Dim Frame = CType(FrameConstructor.Invoke(New Object() {New Byte() {}}), Devices.Device)
			Dim Value As Double = Math.Round(1.5 + 0.5 * Math.Sin(Date.UtcNow.Subtract(Started).TotalSeconds / 10), 3)
			Frame.DC = True
			Frame.Primary.Value = Value
			Frame.Primary.UnitValue = Value
			' The LCDs put the point DecimalPos digits from the left of RawValue, padded to four or
			' five digits: five digits with one before the point read right on both.
			Frame.Primary.RawValue = CLng(Value * 10000)
			Frame.Primary.DecimalPos = 1
			Frame.Primary.Unit = "V"
			Frame.Primary.Range = String.Empty
			Frame.Primary.IsSet = True
			OnDataRecieved(Frame)
		End Sub
	End Class
End Namespace
