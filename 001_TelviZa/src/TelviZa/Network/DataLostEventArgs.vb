Namespace TelviZa.Network
  ''' <summary>
  ''' Carries the number of packets a client missed, counted from the gap in the packet numbers.
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class DataLostEventArgs
    Inherits EventArgs

    Friend ReadOnly Missing As Integer

    Friend Sub New(ByVal Missing As Integer)
      Me.Missing = Missing
    End Sub

  End Class
End Namespace
