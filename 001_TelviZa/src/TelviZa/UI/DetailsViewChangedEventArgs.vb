' Holds a start index and an end index as read-only integers, set once in the constructor and
' handed to handlers of an event.
Imports System.Runtime.InteropServices

Namespace TelviZa.UI
	<ComVisible(False)> _
	Friend NotInheritable Class DetailsViewChangedEventArgs
		Inherits EventArgs

		Friend ReadOnly StartIndex, EndIndex As Integer

		Friend Sub New(ByVal StartIndex As Integer, ByVal EndIndex As Integer)
			Me.StartIndex = StartIndex
			Me.EndIndex = EndIndex
		End Sub
	End Class
End Namespace
