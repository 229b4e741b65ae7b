Imports System.Runtime.InteropServices
Imports HidSharp

Namespace TelviZa.Core.USBHID

  ''' <summary>
  ''' One HID device, found by vendor and product ID, over HidSharp. Input reports are read on a
  ''' background thread and raised one per report, the report ID in byte 0.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class HidManager

    Private ReadOnly VendorID, ProductID As Integer
    Private Device As HidDevice
    Private Stream As HidStream
    Private Reader As Threading.Thread

    ''' <summary>
    ''' When set, CheckForDevice opens a device it finds free.
    ''' </summary>
    Friend AutoConnect As Boolean

    Friend Event DataRecieved(ByVal sender As Object, ByVal e As DataEventArgs)
    Friend Event Disconnected(ByVal sender As Object, ByVal e As EventArgs)

    Friend Sub New(ByVal VendorID As Integer, ByVal ProductID As Integer)
      Me.VendorID = VendorID
      Me.ProductID = ProductID
    End Sub

    Friend ReadOnly Property IsConnected() As Boolean
      Get
        Return Stream IsNot Nothing
      End Get
    End Property

    ''' <summary>
    ''' True: a device is there and can be opened; False: none is attached; UseDefault: one is
    ''' attached but another program holds it.
    ''' </summary>
    Friend Function CheckForDevice() As TriState
      If IsConnected Then Return TriState.True
      Dim Found As HidDevice = FindDevice()
      If Found Is Nothing Then Return TriState.False

      Dim Test As HidStream = Nothing
      If Not Found.TryOpen(ExclusiveConfig, Test) Then Return TriState.UseDefault
      Test.Close()
      If AutoConnect Then Connect()
      Return TriState.True
    End Function

    ''' <summary>
    ''' Opens the device for this program alone and starts reading. HidException when it is
    ''' missing or held by another program.
    ''' </summary>
    Friend Sub Connect()
      If IsConnected Then Return
      Dim Found As HidDevice = FindDevice()
      If Found Is Nothing Then Throw New HidException("No HID device " & VendorID.ToString("X4") & ":" & ProductID.ToString("X4") & " found.")
      Dim Opened As HidStream = Nothing
      If Not Found.TryOpen(ExclusiveConfig, Opened) Then Throw New HidException("The HID device " & VendorID.ToString("X4") & ":" & ProductID.ToString("X4") & " is in use.")
      Opened.ReadTimeout = Threading.Timeout.Infinite
      Device = Found
      Stream = Opened
      Reader = New Threading.Thread(AddressOf ReadLoop)
      Reader.IsBackground = True
      Reader.Name = "HID reader"
      Reader.Start(Opened)
    End Sub

    ''' <summary>
    ''' Closing the stream ends the reader, which then raises Disconnected.
    ''' </summary>
    Friend Sub Disconnect()
      Dim Opened As HidStream = Stream
      If Opened Is Nothing Then Return
      Stream = Nothing
      Opened.Close()
    End Sub

    ''' <summary>
    ''' Sends one report, padded to the device's report length. A device without output reports
    ''' takes the data as a feature report.
    ''' </summary>
    Friend Sub Write(ByVal Data As Byte())
      Try
        If Device.GetMaxOutputReportLength > 0 Then
          Stream.Write(Pad(Data, Device.GetMaxOutputReportLength))
        Else
          Stream.SetFeature(Pad(Data, Device.GetMaxFeatureReportLength))
        End If
      Catch ex As IO.IOException
        Throw New HidException(ex.Message, ex)
      End Try
    End Sub

    Private Shared Function Pad(ByVal Data As Byte(), ByVal Length As Integer) As Byte()
      If Data.Length >= Length Then Return Data
      Dim Report(Length - 1) As Byte
      Array.Copy(Data, Report, Data.Length)
      Return Report
    End Function

    Private Function FindDevice() As HidDevice
      Return DeviceList.Local.GetHidDevices(VendorID, ProductID).FirstOrDefault
    End Function

    Private Shared Function ExclusiveConfig() As OpenConfiguration
      Dim Config As New OpenConfiguration
      Config.SetOption(OpenOption.Exclusive, True)
      Return Config
    End Function

    Private Sub ReadLoop(ByVal State As Object)
      Dim Opened = DirectCast(State, HidStream)
      Dim Report(Device.GetMaxInputReportLength - 1) As Byte
      Try
        Do
          Dim Count As Integer = Opened.Read(Report, 0, Report.Length)
          If Count <= 0 Then Exit Do
          Dim Data(Count - 1) As Byte
          Array.Copy(Report, Data, Count)
          RaiseEvent DataRecieved(Me, New DataEventArgs(Data))
        Loop
      Catch ex As IO.IOException
        ' Unplugged or closed.
      Catch ex As ObjectDisposedException
      Catch ex As TimeoutException
      Finally
        Opened.Dispose()
        If Stream Is Opened Then
          Stream = Nothing
          Device = Nothing
        End If
        RaiseEvent Disconnected(Me, EventArgs.Empty)
      End Try
    End Sub
  End Class

  <ComVisible(False)>
  Friend NotInheritable Class DataEventArgs
    Inherits EventArgs

    Friend ReadOnly Data As Byte()

    Friend Sub New(ByVal Data As Byte())
      Me.Data = Data
    End Sub
  End Class

  <ComVisible(False), Serializable()>
  Friend NotInheritable Class HidException
    Inherits Exception

    Friend Sub New(ByVal Message As String)
      MyBase.New(Message)
    End Sub
    Friend Sub New(ByVal Message As String, ByVal Inner As Exception)
      MyBase.New(Message, Inner)
    End Sub
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
  End Class
End Namespace
