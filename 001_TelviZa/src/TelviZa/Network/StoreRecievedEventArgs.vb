Imports TelviZa.Core

Namespace TelviZa.Network
  ''' <summary>
  ''' Carries the whole log a server sent to a newly connected client.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class StoreRecievedEventArgs
    Inherits EventArgs

    Friend ReadOnly Store As DataStore

    Friend Sub New(ByVal Store As DataStore)
      Me.Store = Store
    End Sub

  End Class
End Namespace
