Namespace DMM.UI
Partial Class WelcomeDialog
    Inherits DialogBase

    Private lblLanguageHead As Label
    Private lblLanguage As Label
    Private WithEvents cboLanguage As ComboBox

End Class
End Namespace
