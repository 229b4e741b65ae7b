' Declares Win32 functions from kernel32 and user32 and adds three helpers built on them.
' BeginUpdate and EndUpdate switch a control's redraw flag with WM_SETREDRAW and repaint
' afterwards. RightAlignMenuItem reads a top-level menu item's information, adds the right-justify
' flag and redraws the menu bar. BeginUpdate and EndUpdate must be called in pairs, or the control
' stays unpainted. The private constructor stops instances being created.
Imports System.Runtime.InteropServices

Namespace TelviZa.Core

  Friend NotInheritable Class NativeMethods

#Region "Declaration of SetThreadExecutionState"
    ''' <summary>
    ''' Returns the previous execution state, or zero when the call fails.
    ''' </summary>
    Friend Declare Auto Function SetThreadExecutionState Lib "Kernel32.DLL" Alias "SetThreadExecutionState" (ByVal state As NativeTypes.Execution_State) As NativeTypes.Execution_State
#End Region

#Region "Declaration of SendMessage"
    <DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Friend Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function
#End Region

#Region "Declaration of GetVersionEx"
    ''' <summary>
    ''' The caller must set the structure's size field before calling.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetVersionEx")> _
    Friend Shared Function GetVersionEx(ByRef osVersionInfo As NativeTypes.OSVersionInfoEX) As Boolean
    End Function
#End Region

#Region "Declaration of GetProductInfo"
    ''' <summary>
    ''' Exists only on Windows Vista and later; on older kernels the call throws
    ''' EntryPointNotFoundException.
    ''' </summary>
    <DllImport("Kernel32.dll", EntryPoint:="GetProductInfo")> _
    Friend Shared Function GetProductInfo(ByVal osMajorVersion As Integer, ByVal osMinorVersion As Integer, ByVal spMajorVersion As Integer, ByVal spMinorVersion As Integer, ByRef Edition As NativeTypes.Product) As Boolean
    End Function
#End Region

#Region "Declaration of GetMenu"
    <DllImport("user32.dll", EntryPoint:="GetMenu")> _
    Private Shared Function GetMenu(ByVal hWnd As IntPtr) As IntPtr
    End Function
#End Region

#Region "Declaration of SetMenuItemInfo"
    <DllImport("user32.dll", EntryPoint:="SetMenuItemInfo")> _
    Private Shared Function SetMenuItemInfo(ByVal hMenu As IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpmii As NativeTypes.MENUITEMINFO) As Boolean
    End Function
#End Region

#Region "Declaration of GetMenuItemInfo"
    <DllImport("user32.dll", EntryPoint:="GetMenuItemInfo")> _
    Private Shared Function GetMenuItemInfo(ByVal hMenu As IntPtr, ByVal uItem As Integer, ByVal fByPosition As Boolean, ByRef lpmii As NativeTypes.MENUITEMINFO) As Boolean
    End Function
#End Region

#Region "Declaration of DrawMenuBar"
    <DllImport("user32.dll", EntryPoint:="DrawMenuBar")> _
    Private Shared Function DrawMenuBar(ByVal hWnd As IntPtr) As Boolean
    End Function
#End Region

#Region "Declaration of GetScrollRange"
    <DllImport("user32.dll", EntryPoint:="GetScrollRange")> _
    Friend Shared Function GetScrollRange(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar, ByRef lpMinPos As Integer, ByRef lpMaxPos As Integer) As Boolean
    End Function
#End Region

#Region "Declaration of GetScrollPos"
    <DllImport("user32.dll", EntryPoint:="GetScrollPos")> _
    Friend Shared Function GetScrollPos(ByVal hWnd As IntPtr, ByVal nBar As NativeTypes.ScrollBar) As Integer
    End Function
#End Region

    ''' <summary>
    ''' WM_SETREDRAW: wParam 0 turns redrawing off, 1 turns it back on.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB

    Private Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Stops the control from redrawing until EndUpdate.
    ''' </summary>
    Friend Shared Sub BeginUpdate(ByVal Control As Control)
      ' Reading Control.Handle creates the window handle if it does not exist yet.
      SendMessage(Control.Handle, WM_SETREDRAW, 0, 0)
    End Sub

    ''' <summary>
    ''' Lets the control redraw again and repaints it.
    ''' </summary>
    Friend Shared Sub EndUpdate(ByVal Control As Control)
      SendMessage(Control.Handle, WM_SETREDRAW, 1, 0)
      ' Paints that were suppressed are not replayed, so the control and its children are
      ' invalidated.
      Control.Invalidate(True)
    End Sub

    ''' <summary>
    ''' MenuItem.Index is the item's position in the form's main menu, so lookups are by position.
    ''' </summary>
    Friend Shared Sub RightAlignMenuItem(ByVal Form As Form, ByVal TopLevelMenuItem As MenuItem)
      Dim hMenu As IntPtr = GetMenu(Form.Handle)

      Dim MII As New NativeTypes.MENUITEMINFO
      MII.cbSize = Marshal.SizeOf(MII)
      ' An 80-character null buffer receives the item text, and cch gives its size.
      MII.dwTypeData = New String(ControlChars.NullChar, 80)
      MII.fType = NativeTypes.MFT.STRING
      MII.cch = MII.dwTypeData.Length
      MII.fState = NativeTypes.MFS.DEFAULT2
      ' Reads ID, submenu, type and data so SetMenuItemInfo writes them back unchanged apart from
      ' the added RIGHTJUSTIFY flag. Any failing call ends the method silently.
      MII.fMask = NativeTypes.MIIM.ID Or NativeTypes.MIIM.SUBMENU Or NativeTypes.MIIM.TYPE Or NativeTypes.MIIM.DATA
      If GetMenuItemInfo(hMenu, TopLevelMenuItem.Index, True, MII) = False Then Exit Sub
      MII.fType = MII.fType Or NativeTypes.MFT.RIGHTJUSTIFY
      If SetMenuItemInfo(hMenu, TopLevelMenuItem.Index, True, MII) = False Then Exit Sub
      ' Menu bar changes do not appear until the bar is redrawn.
      If DrawMenuBar(Form.Handle) = False Then Exit Sub

    End Sub



  End Class
End Namespace
