Namespace TelviZa.Network
  ''' <summary>
  ''' Carries how much of a store packet has arrived, in percent (0 to 100).
  ''' </summary>
  <System.Runtime.InteropServices.ComVisible(False)> Friend NotInheritable Class ProgressEventArgs
    Inherits EventArgs

    Friend ReadOnly Percent As Double

    Friend Sub New(ByVal Percent As Double)
      Me.Percent = Percent
    End Sub

  End Class
End Namespace
