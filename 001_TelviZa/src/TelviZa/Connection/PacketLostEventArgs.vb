' Event data that holds one immutable count of missing packets, fixed when it is constructed.
Namespace TelviZa.Connection
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class PacketLostEventArgs
    Inherits EventArgs

    Friend ReadOnly Missing As Integer

    Friend Sub New(ByVal Missing As Integer)
      Me.Missing = Missing
    End Sub

  End Class
End Namespace
