' Stand-in for LzmaAlone.Properties.Settings of the LZMA decoder library: the Setup creates it and
' calls Reload on a pool thread at start to load the decoder ahead of use. Here Reload loads the
' decoder behind this stand-in (SharpCompress, embedded).
Namespace LzmaAlone.Properties
  Public NotInheritable Class Settings
    Public Sub New()
      Embedded.Attach()
    End Sub

    Public Sub Reload()
      Load()
    End Sub

    Private Shared Sub Load()
      Dim T As Type = GetType(SharpCompress.Compressors.LZMA.LzmaStream)
      Runtime.CompilerServices.RuntimeHelpers.RunClassConstructor(T.TypeHandle)
    End Sub
  End Class
End Namespace
