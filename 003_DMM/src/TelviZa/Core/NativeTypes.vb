Imports System.Runtime.InteropServices

Namespace TelviZa.Core

  ''' <summary>
  ''' Types, structures and COM interfaces for the declarations in NativeMethods.
  ''' </summary>
  Friend NotInheritable Class NativeTypes

    ''' <summary>
    ''' The private constructor stops instances from being created; the class only holds nested
    ''' types.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub

#Region "SetThreadExecutionState"
    ''' <summary>
    ''' Continuous keeps the requested state in force until the next call, and System_Required keeps
    ''' the system from sleeping. Combine them with Or.
    ''' </summary>
    <Flags()> _
    Friend Enum Execution_State As UInteger
      System_Required = &H1UI
      Continuous = &H80000000UI
    End Enum
#End Region

#Region "GetVersionEx / GetProductInfo"
    ''' <summary>
    ''' The layout is sequential, so field order and sizes must match the native structure. Set
    ''' dwOSVersionInfoSize to Marshal.SizeOf of this structure before the call. With CharSet.Auto,
    ''' the text is marshalled as wide characters on Unicode systems.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Friend Structure OSVersionInfoEX
      Friend dwOSVersionInfoSize As Integer
      Friend dwMajorVersion As Integer
      Friend dwMinorVersion As Integer
      Friend dwBuildNumber As Integer
      Friend dwPlatformId As Integer
      ''' <summary>
      ''' Stores a fixed 128-character buffer inline in the structure rather than as a pointer.
      ''' </summary>
      <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> _
      Friend szCSDVersion As String
      Friend wServicePackMajor As Short
      Friend wServicePackMinor As Short
      Friend wSuiteMask As Short
      Friend wProductType As Byte
      Friend wReserved As Byte
    End Structure

    ''' <summary>
    ''' Only the zero value is named; any other product code comes back as an unnamed enum value.
    ''' </summary>
    Friend Enum Product As Integer
      Undefined = &H0
    End Enum
#End Region

#Region "Menus"
    ''' <summary>
    ''' Set cbSize to the structure's size before use. fMask decides which of the remaining fields
    ''' the call reads or fills in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Friend Structure MENUITEMINFO
      Friend cbSize As Integer
      Friend fMask As MIIM
      Friend fType As MFT
      Friend fState As MFS
      Friend wID As Integer
      Friend hSubMenu As IntPtr
      Friend hbmpChecked As IntPtr
      Friend hbmpUnchecked As IntPtr
      Friend dwItemData As IntPtr
      ''' <summary>
      ''' Marshalled as a pointer to the item text; cch holds its length in characters.
      ''' </summary>
      Friend dwTypeData As String
      Friend cch As Integer
      Friend hbmpItem As IntPtr
    End Structure

    ''' <summary>
    ''' Combine these with Or to mark which MENUITEMINFO fields are valid.
    ''' </summary>
    <Flags()> _
    Friend Enum MIIM As Integer
      ID = &H2
      SUBMENU = &H4
      TYPE = &H10
      DATA = &H20
    End Enum

    <Flags()> _
    Friend Enum MFT As Integer
      ''' <summary>
      ''' STRING is zero, so testing it with And always gives zero. It means that no other type bit
      ''' is set.
      ''' </summary>
      [STRING] = &H0
      RIGHTJUSTIFY = &H4000
    End Enum

    <Flags()> _
    Friend Enum MFS As Integer
      DEFAULT2 = &H1000
    End Enum
#End Region

#Region "Scroll bars"
    Friend Enum ScrollBar As Integer
      ''' <summary>
      ''' Selects the vertical bar in the scroll bar calls; only this one value is defined.
      ''' </summary>
      Vertikal = 1
    End Enum
#End Region

#Region "Taskbar (Windows 7 and later)"
    ''' <summary>
    ''' Taskbar progress states; the values equal ProgressBarEx.vState.
    ''' </summary>
    Friend Enum TBPFLAG As Integer
      TBPF_NOPROGRESS = 0
      TBPF_INDETERMINATE = &H1
      TBPF_NORMAL = &H2
      TBPF_ERROR = &H4
      TBPF_PAUSED = &H8
    End Enum

    ''' <summary>
    ''' COM interop calls methods by their vtable slot, so every method must stay in this order,
    ''' including those inherited from ITaskbarList and ITaskbarList2. HrInit has to be called
    ''' before the other methods.
    ''' </summary>
    <ComImport(), Guid("ea1afb91-9e28-4b86-90e9-9e9f8a5eefaf"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface ITaskbarList3
      ' ITaskbarList
      <PreserveSig()> Sub HrInit()
      <PreserveSig()> Sub AddTab(ByVal hwnd As IntPtr)
      <PreserveSig()> Sub DeleteTab(ByVal hwnd As IntPtr)
      <PreserveSig()> Sub ActivateTab(ByVal hwnd As IntPtr)
      <PreserveSig()> Sub SetActiveAlt(ByVal hwnd As IntPtr)
      ' ITaskbarList2
      <PreserveSig()> Sub MarkFullscreenWindow(ByVal hwnd As IntPtr, <MarshalAs(UnmanagedType.Bool)> ByVal fFullscreen As Boolean)
      ' ITaskbarList3
      <PreserveSig()> Sub SetProgressValue(ByVal hwnd As IntPtr, ByVal ullCompleted As ULong, ByVal ullTotal As ULong)
      ''' <summary>
      ''' Takes one of the TBPFLAG values above; TBPF_NOPROGRESS removes the progress display.
      ''' </summary>
      <PreserveSig()> Sub SetProgressState(ByVal hwnd As IntPtr, ByVal tbpFlags As TBPFLAG)
    End Interface

    ''' <summary>
    ''' Creating this class with New makes the shell's taskbar object, which is then cast to
    ''' ITaskbarList3.
    ''' </summary>
    <ComImport(), Guid("56FDF344-FD6D-11d0-958A-006097C9A090"), ClassInterface(ClassInterfaceType.None)> _
    Friend Class CTaskbarList
    End Class
#End Region

#Region "Shell links"
    ''' <summary>
    ''' The methods must follow the native vtable order. None of them uses PreserveSig, so a failing
    ''' HRESULT is raised as an exception.
    ''' </summary>
    <ComImport(), Guid("000214F9-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface IShellLink
      ''' <summary>
      ''' The StringBuilder must have at least cchMaxPath characters of capacity, because the native
      ''' side writes into that buffer.
      ''' </summary>
      Sub GetPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As Text.StringBuilder, ByVal cchMaxPath As Integer, ByVal pfd As IntPtr, ByVal fFlags As Integer)
      Sub GetIDList(ByRef ppidl As IntPtr)
      Sub SetIDList(ByVal pidl As IntPtr)
      Sub GetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As Text.StringBuilder, ByVal cchMaxName As Integer)
      Sub SetDescription(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszName As String)
      Sub GetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As Text.StringBuilder, ByVal cchMaxPath As Integer)
      Sub SetWorkingDirectory(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszDir As String)
      Sub GetArguments(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As Text.StringBuilder, ByVal cchMaxPath As Integer)
      Sub SetArguments(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszArgs As String)
      Sub GetHotkey(ByRef pwHotkey As Short)
      Sub SetHotkey(ByVal wHotkey As Short)
      Sub GetShowCmd(ByRef piShowCmd As Integer)
      Sub SetShowCmd(ByVal iShowCmd As Integer)
      Sub GetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As Text.StringBuilder, ByVal cchIconPath As Integer, ByRef piIcon As Integer)
      Sub SetIconLocation(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszIconPath As String, ByVal iIcon As Integer)
      Sub SetRelativePath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszPathRel As String, ByVal dwReserved As Integer)
      Sub Resolve(ByVal hwnd As IntPtr, ByVal fFlags As Integer)
      Sub SetPath(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFile As String)
    End Interface

    ''' <summary>
    ''' Obtained by casting the same shell link object; Save then writes the link to a file.
    ''' GetClassID comes first because it is inherited from IPersist.
    ''' </summary>
    <ComImport(), Guid("0000010b-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Friend Interface IPersistFile
      ' IPersist
      Sub GetClassID(ByRef pClassID As Guid)
      ' IPersistFile
      <PreserveSig()> Function IsDirty() As Integer
      Sub Load(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, ByVal dwMode As Integer)
      ''' <summary>
      ''' fRemember as True makes the saved file the object's current file.
      ''' </summary>
      Sub Save(<MarshalAs(UnmanagedType.LPWStr)> ByVal pszFileName As String, <MarshalAs(UnmanagedType.Bool)> ByVal fRemember As Boolean)
    End Interface
#End Region

  End Class
End Namespace
