Imports System.Net

Namespace TelviZa.Network
  ''' <summary>
  ''' Carries one reply to an AutoDiscovery search and the address it came from.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class ResponseEventArgs
    Inherits EventArgs

    Friend ReadOnly Data As Byte()
    Friend ReadOnly Source As IPEndPoint

    Friend Sub New(ByVal Data As Byte(), ByVal Source As IPEndPoint)
      Me.Data = Data
      Me.Source = Source
    End Sub

  End Class
End Namespace
