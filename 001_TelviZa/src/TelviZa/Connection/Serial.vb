Imports System.Collections.ObjectModel
Imports System.IO.Ports
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace TelviZa.Connection
	''' <summary>
	''' A meter on a serial port. A reader thread hands whatever arrives to HandleDataReceived, so
	''' the decoding never runs on the form's thread.
	''' </summary>
	<ComVisible(False)>
	Friend Class Serial
		Inherits Connection

		Private ComPort As SerialPort
		Private Reader As Threading.Thread
		Private Running As Boolean

		Friend Sub New(Form As Form)
			MyBase.New(Form)
		End Sub

		''' <summary>
		''' The serial ports of this machine as "PORT (description)". The description is empty
		''' where the system names none, which gives "PORT ()".
		''' </summary>
		Friend Shared ReadOnly Property ComPorts() As ReadOnlyCollection(Of String)
			Get
				Dim Result As New List(Of String)
				For Each Name As String In SerialPort.GetPortNames()
					Result.Add(Name & " (" & PortDescription(Name) & ")")
				Next
				Result.Sort(StringComparer.Ordinal)
				Return New ReadOnlyCollection(Of String)(Result)
			End Get
		End Property

		''' <summary>
		''' The product name the kernel gives a USB serial adapter (/sys/class/tty/NAME/device and
		''' its parents); empty elsewhere.
		''' </summary>
		Private Shared Function PortDescription(ByVal Name As String) As String
			Try
				Dim Dir As String = IO.Path.Combine("/sys/class/tty", IO.Path.GetFileName(Name))
				Dir = IO.Path.Combine(Dir, "device")
				For I As Integer = 0 To 2
					Dim Product As String = IO.Path.Combine(Dir, "product")
					If IO.File.Exists(Product) Then Return IO.File.ReadAllText(Product).Trim
					Dir = IO.Path.Combine(Dir, "..")
				Next
			Catch ex As Exception
			End Try
			Return String.Empty
		End Function

		Friend Overrides Sub Dispose()
			MyBase.Dispose()
			If ComPort IsNot Nothing Then
				ComPort.Dispose()
				ComPort = Nothing
			End If
		End Sub

		Private LastErr As Date
		Private ErrCount As Integer
		Private ErrShown As Boolean
		Private ErrData As String
		''' <summary>
		''' Opens "PORT,baud,bits,parity,stop", e.g. "COM3,2400,7,O,1"; parity is N, E, O, M or S.
		''' </summary>
		Protected Overrides Sub DoConnect(ConnectionString As String)
			ErrCount = 0
			LastErr = Nothing
			ErrShown = False
			ErrData = String.Empty

			Dim Parts As String() = ConnectionString.Split(","c)
			_DeviceName = Parts(0)
			ComPort = New SerialPort(Parts(0), Integer.Parse(Parts(1), App.ICul), ParseParity(Parts(3)), Integer.Parse(Parts(2), App.ICul), ParseStopBits(Parts(4)))
			ComPort.ReadTimeout = 500
			ComPort.Open()

			Running = True
			Reader = New Threading.Thread(AddressOf ReadLoop)
			Reader.IsBackground = True
			Reader.Name = "Serial " & Parts(0)
			Reader.Start()

			Dim InitData = App.Device.CreateInitData()
			If InitData IsNot Nothing Then
				Write(InitData)
			End If
		End Sub

		Private Shared Function ParseParity(ByVal Value As String) As Parity
			Select Case Value.Trim.ToUpperInvariant
				Case "E" : Return Parity.Even
				Case "O" : Return Parity.Odd
				Case "M" : Return Parity.Mark
				Case "S" : Return Parity.Space
				Case Else : Return Parity.None
			End Select
		End Function

		Private Shared Function ParseStopBits(ByVal Value As String) As StopBits
			Select Case Value.Trim
				Case "1.5" : Return StopBits.OnePointFive
				Case "2" : Return StopBits.Two
				Case Else : Return StopBits.One
			End Select
		End Function

		Protected Overrides Sub DoDisconnect()
			Running = False
			If ComPort IsNot Nothing AndAlso ComPort.IsOpen Then
				ComPort.Close()
			End If
			If Reader IsNot Nothing AndAlso Reader IsNot Threading.Thread.CurrentThread Then
				Reader.Join(1000)
			End If
			Reader = Nothing
		End Sub

		Friend Overrides Sub Write(Data() As Byte)
			ComPort.Write(Data, 0, Data.Length)
		End Sub

		''' <summary>
		''' Waits for bytes and hands them on. A port that goes away ends the link.
		''' </summary>
		Private Sub ReadLoop()
			Try
				Do While Running
					If ComPort.BytesToRead > 0 Then
						HandleDataReceived()
					Else
						Threading.Thread.Sleep(10)
					End If
				Loop
			Catch ex As IO.IOException
				If Running Then RaiseDisconnected()
			Catch ex As InvalidOperationException
				If Running Then RaiseDisconnected()
			Catch ex As NullReferenceException
				' The port was dropped by Dispose.
			End Try
		End Sub

		''' <summary>
		''' Everything the port holds now; an empty array when nothing is waiting.
		''' </summary>
		Friend Function ReadExisting() As Byte()
			Dim Count As Integer = ComPort.BytesToRead
			Dim Data(Count - 1) As Byte
			If Count = 0 Then Return Data
			Count = ComPort.Read(Data, 0, Count)
			If Count < Data.Length Then ReDim Preserve Data(Count - 1)
			Return Data
		End Function

		Friend Overridable Sub HandleDataReceived()
			Decode(ReadExisting())
		End Sub

		''' <summary>
		''' Runs on the reader thread: the device collects the bytes into a packet, and a complete
		''' packet becomes a frame of the device's type.
		''' </summary>
		Protected Sub Decode(ByVal Data As Byte())
			Dim RawData As Byte() = Nothing
			Try
				RawData = App.Device.PreProcessData(Data)
				' Nothing from PreProcessData means no packet is complete yet.
				If RawData Is Nothing Then Exit Sub
				Dim Frame = CType(FrameConstructor.Invoke(New Object() {RawData}), Devices.Device)
				OnDataRecieved(Frame)
			Catch ex As Exception When TypeOf ex Is Devices.UnknownDataException OrElse (TypeOf ex Is TargetInvocationException AndAlso TypeOf ex.InnerException Is Devices.UnknownDataException)
				' PreProcessData throws its own UnknownDataException; the dialog shows the inner
				' exception, so that one is wrapped like the constructor's.
				If Not TypeOf ex Is TargetInvocationException Then ex = New TargetInvocationException(ex)
				' The same throttle as the USB and UDP links: one dialog per connection, after more
				' than five unknown packets with the latest under five seconds old.
				If LastErr > DateTime.UtcNow.AddSeconds(-5) AndAlso ErrCount > 5 AndAlso Not ErrShown Then
					UI.UnknownDataDialog.ShowAsync(ex, _DeviceName, ErrData)
					ErrShown = True
				Else
					If RawData IsNot Nothing Then
						ErrData &= App.HexView(RawData)
						ErrData = ErrData.Substring(0, ErrData.Length - 4)
					End If
					LastErr = DateTime.UtcNow
					ErrCount += 1
				End If
			End Try
		End Sub
	End Class
End Namespace
