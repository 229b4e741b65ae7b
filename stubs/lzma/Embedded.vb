' Stand-in for the LZMA decoder library (LzmaAlone / SevenZip SDK) that the Setup loads from its
' embedded resource TelviZa.LZMAdec.dll.df. This part serves the files of the NuGet package
' SharpCompress (and what it needs), which this assembly carries as embedded resources, so that
' nothing but Setup.exe has to sit on disk.
Imports System.Reflection

Friend Module Embedded
  Private Attached As Boolean
  Private ReadOnly Loaded As New Dictionary(Of String, Assembly)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Hooks AssemblyResolve once; called before any method that names a SharpCompress type runs.
  ''' </summary>
  Friend Sub Attach()
    SyncLock Loaded
      If Attached Then Return
      Attached = True
      AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Resolve
    End SyncLock
  End Sub

  Private Function Resolve(ByVal sender As Object, ByVal args As ResolveEventArgs) As Assembly
    Dim Name As String = New AssemblyName(args.Name).Name
    SyncLock Loaded
      If Loaded.ContainsKey(Name) Then Return Loaded(Name)
      Using S As Stream = GetType(Embedded).Assembly.GetManifestResourceStream(Name & ".dll")
        If S Is Nothing Then Return Nothing
        Using M As New MemoryStream
          S.CopyTo(M)
          Dim A As Assembly = Assembly.Load(M.ToArray)
          Loaded(Name) = A
          Return A
        End Using
      End Using
    End SyncLock
  End Function
End Module
