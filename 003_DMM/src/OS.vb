Imports System.IO

''' <summary>
''' Tells which operating system and runtime the program runs on.
''' </summary>
Friend Module OS
  Friend Enum OperatingSystems
    Windows
    Linux
    MacOS
    Android
    ReactOS
    Unknown
  End Enum

  Friend Enum Runtimes
    DotNet
    Mono
  End Enum

  ''' <summary>
  ''' Mono is recognised by whether the type Mono.Runtime can be found; any other runtime counts as
  ''' DotNet.
  ''' </summary>
  Friend ReadOnly Runtime As Runtimes = If(Type.GetType("Mono.Runtime") Is Nothing, Runtimes.DotNet, Runtimes.Mono)
  Friend ReadOnly OperatingSystemVersion As System.OperatingSystem = Environment.OSVersion
  ''' <summary>
  ''' Must stay below OperatingSystemVersion, because module fields are initialised in textual order
  ''' and GetOperatingSystem reads that field.
  ''' </summary>
  Friend ReadOnly OperatingSystem As OperatingSystems = GetOperatingSystem()

  Private Function GetOperatingSystem() As OperatingSystems
    Select Case OperatingSystemVersion.Platform
      Case PlatformID.Win32NT, PlatformID.Win32Windows, PlatformID.Win32S, PlatformID.WinCE
        Return OperatingSystems.Windows
      Case PlatformID.MacOSX
        Return OperatingSystems.MacOS
      ' Unix is reported for macOS and Android too, so well-known paths are probed: the
      ' CoreServices folder means macOS, and build.prop means Android.
      Case PlatformID.Unix
        If Directory.Exists("/System/Library/CoreServices") Then Return OperatingSystems.MacOS
        If File.Exists("/system/build.prop") Then Return OperatingSystems.Android
        Return OperatingSystems.Linux
    End Select
    ' Any other PlatformID ends up here; this function never returns ReactOS.
    Return OperatingSystems.Unknown
  End Function
End Module
