Namespace TelviZa.UI
Partial Class HelpForm

    Private wbHelp As New WebBrowser()

End Class
End Namespace
