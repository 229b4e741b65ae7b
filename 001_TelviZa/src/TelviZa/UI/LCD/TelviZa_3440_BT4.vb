Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports TelviZa.Devices

Namespace TelviZa.UI.LCD
    ''' <summary>
    ''' Flush buttons 
    ''' remote support
    ''' </summary>
    ''' <remarks>PT43/4 All0</remarks>
    <ComVisible(False)> _
    Friend NotInheritable Class TelviZa_3440_BT4 : Inherits TelviZa_3440_BT3

        ''' <summary>
        ''' Paints exactly like TelviZa_3440_BT3, since nothing is overridden.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
    End Class
End Namespace
