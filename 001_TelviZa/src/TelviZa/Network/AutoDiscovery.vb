Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace TelviZa.Network
  ''' <summary>
  ''' Searches the local network for servers: PerformSearch sends a broadcast to Port, and every
  ''' server answering raises ResponseReceived on the listening thread. A server's reply is its Int32
  ''' port followed by two length-prefixed ASCII strings, the machine name and the device.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class AutoDiscovery

    ''' <summary>
    ''' The port servers listen on for searches.
    ''' </summary>
    Friend Const DiscoveryPort As Integer = 3775

    Friend Event ResponseReceived(ByVal sender As Object, ByVal e As ResponseEventArgs)

    Private ReadOnly Port As Integer
    Private ReadOnly Udp As UdpClient

    Friend Sub New(ByVal Port As Integer)
      Me.Port = Port
      Udp = New UdpClient(0)
      Udp.EnableBroadcast = True
      Dim Listen As New Thread(AddressOf ListenLoop)
      Listen.IsBackground = True
      Listen.Start()
    End Sub

    Friend Sub PerformSearch(ByVal Data As Byte())
      Udp.Send(Data, Data.Length, New IPEndPoint(IPAddress.Broadcast, Port))
    End Sub

    Friend Sub Dispose()
      Udp.Close()
    End Sub

    Private Sub ListenLoop()
      Dim Source As New IPEndPoint(IPAddress.Any, 0)
      Do
        Try
          Dim Data As Byte() = Udp.Receive(Source)
          RaiseEvent ResponseReceived(Me, New ResponseEventArgs(Data, Source))
        Catch ex As SocketException
          Return
        Catch ex As ObjectDisposedException
          Return
        End Try
      Loop
    End Sub

  End Class
End Namespace
