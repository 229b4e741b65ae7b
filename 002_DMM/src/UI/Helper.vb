' Computes shared UI values once in the module's constructor: the dialog font, the application
' icon, the screen DPI and paddings scaled from 96-DPI base sizes. GetImage loads embedded bitmaps
' by resource name. SetFormSize fits a form's client area around its controls. MainForm reads
' these values while it lays out its controls.
Imports System
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Windows.Forms

Namespace UI
    Friend Module Helper
        Friend ReadOnly DefaultFont As Font
        Friend ReadOnly DefaultIcon As Icon

        Friend ReadOnly DpiX As Single
        Friend ReadOnly DpiY As Single
        Friend ReadOnly MulX As Single
        Friend ReadOnly MulY As Single

        Friend ReadOnly OPadX As Integer
        Friend ReadOnly OPadY As Integer
        Friend ReadOnly IPadX As Integer
        Friend ReadOnly IPadY As Integer

        Sub New()
            Try
                DefaultFont = SystemFonts.DialogFont
            Catch ex As Exception
                Throw New Exception("Can't get the system default font! Your windows font store seems to be corrupted.", ex)
            End Try
            Using Bitmap As New Drawing.Bitmap(1, 1, PixelFormat.Format24bppRgb)
                Using G As Drawing.Graphics = Drawing.Graphics.FromImage(Bitmap)
                    DpiX = G.DpiX
                    DpiY = G.DpiY
                End Using
            End Using

            ' The icon is loaded only for the DotNet runtime; otherwise DefaultIcon stays Nothing.
            If OS.Runtime = OS.Runtimes.DotNet Then
                Try
                    Using Stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.Autorun.ico")
                        If Stream Is Nothing Then
                            Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
                        End If
                        DefaultIcon = New Icon(Stream)
                    End Using
                Catch ex As Exception
                    Throw New Exception("Can't get the application icon! The application file seems to be corrupted.", ex)
                End Try
            End If

            ' Scale factors relative to 96 DPI, e.g. 120 DPI gives 1.25.
            MulX = DpiX / 96
            MulY = DpiY / 96

            ' Outer padding is 12 and inner padding 6 at 96 DPI, rounded on assignment. At 1.25
            ' they become 15 and 8, because 7.5 rounds to the even number.
            OPadX = 12 * MulX
            OPadY = 12 * MulY
            IPadX = 6 * MulX
            IPadY = 6 * MulY
        End Sub

        Friend Function GetImage(ByVal Name As String) As Bitmap
            Using Stream As IO.Stream = Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM." & Name)
                If Stream Is Nothing Then
                    Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
                End If

                ' Copies into a new Bitmap so the result no longer depends on the stream closed at
                ' End Using.
                Return New Bitmap(Image.FromStream(Stream))
            End Using
        End Function

        ''' <summary>
        ''' Fits the client area to the rightmost and lowest control edges plus a fixed, unscaled
        ''' 12-pixel margin.
        ''' </summary>
        Friend Sub SetFormSize(ByVal Form As Form)
            Dim Height As Integer
            Dim Width As Integer
            For Each Control As Control In Form.Controls
                If Control.Right > Width Then
                    ' A picture box at index 0 is treated as spanning the full width, so 12 is
                    ' subtracted to cancel the margin added below. For example, a 400-wide header
                    ' that is the widest control gives a client width of 400.
                    If TypeOf Control Is PictureBox AndAlso (Form.Controls.IndexOf(Control) = 0) Then
                        Width = Control.Right - 12
                    Else
                        Width = Control.Right
                    End If
                End If
                If Control.Bottom > Height Then
                    Height = Control.Bottom
                End If
            Next Control
            Form.ClientSize = New Size(Width + 12, Height + 12)
        End Sub
    End Module
End Namespace
