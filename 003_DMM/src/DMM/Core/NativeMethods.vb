Imports System.Runtime.InteropServices

Namespace DMM.Core
	Friend NotInheritable Class NativeMethods
		Private Sub New()
		End Sub
		'Already including all constants, methods, etc could be complete overkill
#Region "Window messages, etc"
		<DllImport("user32.dll", EntryPoint:="SendMessage")> _
		Friend Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
		End Function
#End Region
	End Class
End Namespace
