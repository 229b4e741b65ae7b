Imports System.Runtime.InteropServices

Namespace TelviZa.UI
	''' <summary>
	''' A ListView that paints through a back buffer, so the log does not flicker while rows are
	''' added.
	''' </summary>
	<ComVisible(False)> _
	Friend NotInheritable Class BufferedListView
		Inherits ListView

		Friend Sub New()
			DoubleBuffered = True
		End Sub
	End Class
End Namespace
