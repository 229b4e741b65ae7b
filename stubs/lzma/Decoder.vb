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
      If properties Is Nothing OrElse properties.Length < 5 Then Throw New ArgumentException("LZMA properties need 5 bytes", "properties")
      Me.Properties = CType(properties.Clone(), Byte())
    End Sub

    ''' <summary>
    ''' Decodes inSize bytes of raw LZMA data from inStream into outStream; outSize -1 means the
    ''' size is unknown and the data ends with an end marker. progress is not used.
    ''' </summary>
    Public Sub Code(ByVal inStream As Stream, ByVal outStream As Stream, ByVal inSize As Long, ByVal outSize As Long, ByVal progress As Object)
      If Properties Is Nothing Then Throw New InvalidOperationException("SetDecoderProperties was not called")
      Decode(inStream, outStream, inSize, outSize)
    End Sub

    Private Sub Decode(ByVal inStream As Stream, ByVal outStream As Stream, ByVal inSize As Long, ByVal outSize As Long)
      Using Lzma As New SharpCompress.Compressors.LZMA.LzmaStream(Properties, inStream, inSize, outSize)
        Dim Buffer(32767) As Byte
        Dim Left As Long = outSize
        Do
          Dim Count As Integer = Buffer.Length
          If outSize >= 0 Then
            If Left <= 0 Then Exit Do
            Count = CInt(Math.Min(Left, Buffer.Length))
          End If
          Dim Read As Integer = Lzma.Read(Buffer, 0, Count)
          If Read <= 0 Then Exit Do
          outStream.Write(Buffer, 0, Read)
          Left -= Read
        Loop
        If outSize >= 0 AndAlso Left > 0 Then Throw New EndOfStreamException("LZMA data ended early")
      End Using
    End Sub
  End Class
End Namespace
