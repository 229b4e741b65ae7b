' Event data that carries one decoded Device, set once in the constructor and read-only
' afterwards.
Imports TelviZa.Devices

Namespace TelviZa.Connection
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class DataRecievedEventArgs
    Inherits EventArgs

    Friend ReadOnly Data As Device

    Friend Sub New(ByVal Data As Device)
      Me.Data = Data
    End Sub

  End Class

End Namespace
