Imports System.Runtime.InteropServices, System.Runtime.Serialization
Imports DMM.Core, DMM.DataFrames

Namespace DMM.Connection

  ''' <summary>
  ''' Event arguments class for connection data arrival.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class DataRecievedEventArgs : Inherits EventArgs
    ''' <summary>
    ''' ReadOnly, so an event handler cannot replace the frame that other handlers will see.
    ''' </summary>
    Friend ReadOnly Data As DataFrame
    Friend Sub New(ByVal Data As DataFrame)
      Me.Data = Data
    End Sub
  End Class

  ''' <summary>
  ''' Event arguments class for connection data arrival.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class StoreRecievedEventArgs : Inherits EventArgs
    Friend ReadOnly Data As DataStore
    Friend Sub New(ByVal Data As DataStore)
      Me.Data = Data
    End Sub
  End Class

  ''' <summary>
  ''' Exception thrown when device is not found.
  ''' </summary>
  <Serializable, ComVisible(False)> Friend NotInheritable Class DeviceNotFoundException : Inherits Exception

    ''' <summary>
    ''' Gets whether any devices were found.
    ''' </summary>
    Friend FoundAny As Boolean

    ''' <summary>
    ''' Required so runtime formatters can rebuild this Serializable exception from its serialized
    ''' state.
    ''' </summary>
    Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    ''' <summary>
    ''' The message is always the same, so callers tell the cases apart by FoundAny rather than by
    ''' message text.
    ''' </summary>
    Friend Sub New(ByVal FoundAny As Boolean)
      MyBase.New("Device not found!")
      Me.FoundAny = FoundAny
    End Sub
  End Class

  ''' <summary>
  ''' Event arguments class for connection data loss.
  ''' </summary>
  <ComVisible(False)>
  Friend NotInheritable Class PacketLostEventArgs : Inherits EventArgs
    Friend ReadOnly Missing As Integer
    Friend Sub New(ByVal Missing As Integer)
      Me.Missing = Missing
    End Sub
  End Class

End Namespace
