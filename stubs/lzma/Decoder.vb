' Stand-in for SevenZip.Compression.LZMA.Decoder of the LZMA decoder library: the members the
' Setup calls (SetDecoderProperties with the 5 property bytes of an .lzma file, then Code), handing
' the decoding on to SharpCompress's LzmaStream.
Namespace SevenZip.Compression.LZMA
  Public NotInheritable Class Decoder
    Private Properties() As Byte

    Public Sub New()
      Embedded.Attach()
    End Sub

    Public Sub SetDecoderProperties(ByVal properties() As Byte)
      Me.Properties = properties
    End Sub

    ''' <summary>
    ''' Decodes inSize bytes of raw LZMA data from inStream into outStream, outSize bytes in all.
    ''' progress is not used.
    ''' </summary>
    Public Sub Code(ByVal inStream As Stream, ByVal outStream As Stream, ByVal inSize As Long, ByVal outSize As Long, ByVal progress As Object)
      Using Lzma As New SharpCompress.Compressors.LZMA.LzmaStream(Properties, inStream, inSize, outSize)
        Lzma.CopyTo(outStream)
      End Using
    End Sub
  End Class
End Namespace
