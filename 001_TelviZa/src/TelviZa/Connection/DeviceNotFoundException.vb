' An exception for when no matching device is found; FoundAny records whether any other device was
' seen at all.
Namespace TelviZa.Connection
  <System.Runtime.InteropServices.ComVisible(False), Serializable()> _
  Friend NotInheritable Class DeviceNotFoundException
    Inherits Exception

    Friend FoundAny As Boolean

    ''' <summary>
    ''' This constructor rebuilds the exception during deserialization, which the Serializable
    ''' attribute needs.
    ''' </summary>
    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
    End Sub
    Friend Sub New(ByVal FoundAny As Boolean)
      MyBase.New("Device not found!")
      Me.FoundAny = FoundAny
    End Sub
  End Class

End Namespace
