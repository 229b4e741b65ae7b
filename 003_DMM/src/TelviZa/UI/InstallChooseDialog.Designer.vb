Namespace TelviZa.UI

    Partial Friend Class InstallChooseDialog
        Inherits DialogBase

        ''' <summary>
        ''' Treeview für das Auswahlfenster
        ''' </summary>
        Private WithEvents tvContent As New Windows.Forms.TreeView
        ''' <summary>
        ''' Beschriftung für das Installationsverzeichnis
        ''' </summary>
        Private lblLocation As New Windows.Forms.Label
        ''' <summary>
        ''' Eingabefeld für das Installationsverzeichnis
        ''' </summary>
        Private txtLocation As New Windows.Forms.TextBox
        ''' <summary>
        ''' Auswahlschaltfläche für das Installationsverzeichnis
        ''' </summary>
        Private WithEvents btnLocation As New Windows.Forms.Button

    End Class
End Namespace
