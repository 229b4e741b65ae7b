' Event data that carries one DataStore, set in the constructor and read-only after that.
Imports TelviZa.Core

Namespace TelviZa.Connection
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class StoreRecievedEventArgs
    Inherits EventArgs

    Friend ReadOnly Data As DataStore

    Friend Sub New(ByVal Data As DataStore)
      Me.Data = Data
    End Sub

  End Class

End Namespace
