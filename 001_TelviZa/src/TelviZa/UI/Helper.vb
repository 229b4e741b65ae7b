Imports System.IO
Imports System.Reflection
Imports System.IO.Compression
Imports System.Drawing.Text
Imports System.Runtime.InteropServices

Namespace TelviZa.UI
	''' <summary>
	''' Builds the shared fonts, icon, DPI scale factors and paddings once, in the module's
	''' constructor, and serves embedded resources looked up by App.NS plus a dot plus a name. Other
	''' UI code only reads these values: DialogBase, ChartControl and FeedbackDialog take
	''' DefaultFont, BoldFont, ItalicFont, DefaultIcon, MulX/MulY and the OPad/IPad sizes from here.
	''' It also offers a message box that returns at once and a routine that sizes a form to fit its
	''' controls.
	''' </summary>
	Friend Module Helper
		Friend ReadOnly FixedFont As Font
		Friend ReadOnly SmallFixedFont As Font
		Friend ReadOnly DefaultFont As Font
		Friend ReadOnly BoldFont As Font
		Friend ReadOnly ItalicFont As Font

		''' <summary>
		''' LCD font. Falls back to Microsoft Sans Serif when the embedded font is missing; LcdBase
		''' then draws the decimal point inline.
		''' </summary>
		Friend ReadOnly Monitor As FontFamily
		''' <summary>
		''' Logo font, with the same fallback as Monitor.
		''' </summary>
		Friend ReadOnly HelveticaBlack As FontFamily

		Friend ReadOnly DefaultIcon As Icon

		Private PrivateFonts As New PrivateFontCollection

		Friend ReadOnly DpiX As Single
		Friend ReadOnly DpiY As Single

		Friend ReadOnly MulX As Single
		Friend ReadOnly MulY As Single

		Friend ReadOnly OPadX As Integer
		Friend ReadOnly OPadY As Integer
		Friend ReadOnly IPadX As Integer
		Friend ReadOnly IPadY As Integer

		''' <summary>
		''' Order matters: BoldFont and ItalicFont are derived from DefaultFont, and MulX/MulY come
		''' from DpiX/DpiY and then feed the paddings. A failure to create a fixed, default, bold or
		''' italic font, or the icon, leaves this constructor by an exception.
		''' </summary>
		Sub New()
			Try 'Try to use courier new
				FixedFont = New Font("Courier New", 10.0F, FontStyle.Regular, GraphicsUnit.Point)
			Catch ex As Exception
				Try
					Throw New Exception
				Catch exx As Exception
					Throw New Exception("No regular font with a fixed width found! Your windows font store seems to be corrupted.", exx)
				End Try
			End Try

			Try 'Try to use courier new
				SmallFixedFont = New Font("Courier New", 8.0F, FontStyle.Regular, GraphicsUnit.Point)
			Catch ex As Exception
				Try
					Throw New Exception
				Catch exx As Exception
					Throw New Exception("No regular font with a fixed width found! Your windows font store seems to be corrupted.", exx)
				End Try
			End Try

			Try : DefaultFont = SystemFonts.DialogFont : Catch ex As Exception
				Throw New Exception("Can't get the system default font! Your windows font store seems to be corrupted.", ex)
			End Try

			' When the dialog font cannot take the bold style, a generic sans serif font of the
			' same point size is used instead.
			Try : BoldFont = New Font(DefaultFont, FontStyle.Bold) : Catch
				Try : BoldFont = New Font(FontFamily.GenericSansSerif, DefaultFont.SizeInPoints, FontStyle.Bold, GraphicsUnit.Point) : Catch ex As Exception
					Throw New Exception("No bold sans serif font found! Your windows font store seems to be corrupted.", ex)
				End Try
			End Try

			Try : ItalicFont = New Font(DefaultFont, FontStyle.Italic) : Catch
				Try : ItalicFont = New Font(FontFamily.GenericSansSerif, DefaultFont.SizeInPoints, FontStyle.Italic, GraphicsUnit.Point) : Catch ex As Exception
					Throw New Exception("No italic sans serif font found! Your windows font store seems to be corrupted.", ex)
				End Try
			End Try

			' Any failure in LoadPrivateFont, whether a missing resource, bad data or no new
			' family found, lands in this Catch and selects the fallback family.
			Try : Monitor = LoadPrivateFont(App.NS & ".Monitor.ttf") : Catch
				Monitor = New FontFamily("Microsoft Sans Serif")
			End Try

			Try : HelveticaBlack = LoadPrivateFont(App.NS & ".HelveticaBlack.ttf") : Catch
				HelveticaBlack = New FontFamily("Microsoft Sans Serif")
			End Try

			' The DPI is read from a Graphics on a throwaway 1x1 bitmap, which is disposed right
			' after.
			Using NewImage As New Bitmap(1, 1, Drawing.Imaging.PixelFormat.Format24bppRgb)
				Using G As Graphics = Graphics.FromImage(NewImage)
					DpiX = G.DpiX
					DpiY = G.DpiY
				End Using
			End Using

			' The icon is only loaded on the .NET runtime; on any other runtime DefaultIcon stays
			' Nothing, which DialogBase then assigns as its form icon.
			If OS.Runtime = OS.Runtimes.DotNet Then
				Dim IconName As String = App.NS & ".DMMTool.ico"
				Try : Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(IconName)
						If Stream Is Nothing Then Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
						DefaultIcon = New Icon(Stream)
					End Using : Catch ex As Exception
					Throw New Exception("Can't get the application icon! The application file seems to be corrupted.", ex)
				End Try
			End If

			' Scaling is relative to 96 DPI: at 144 DPI, MulX is 1.5, so OPadX becomes 18 and
			' IPadX becomes 9.
			MulX = DpiX / 96.0F
			MulY = DpiY / 96.0F

			OPadX = CInt(12.0F * MulX)
			OPadY = CInt(12.0F * MulY)
			IPadX = CInt(6.0F * MulX)
			IPadY = CInt(6.0F * MulY)
		End Sub

		''' <summary>
		''' Loads a Deflate-packed font resource (Name &amp; ".df") and returns its family.
		''' </summary>
		Private Function LoadPrivateFont(ByVal Name As String) As FontFamily
			Dim Data() As Byte
			' The resource name used is Name with ".df" appended; it is inflated in 32 KB chunks
			' until Read returns 0.
			Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(Name & ".df")
				If Stream Is Nothing Then Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
				Using UncompressedStream As New MemoryStream
					Using Deflate As New DeflateStream(Stream, CompressionMode.Decompress)
						Dim Buffer(32767) As Byte
						Do
							Dim Read As Integer = Deflate.Read(Buffer, 0, Buffer.Length)
							If Read <= 0 Then Exit Do
							UncompressedStream.Write(Buffer, 0, Read)
						Loop
					End Using
					Data = UncompressedStream.ToArray
				End Using
			End Using

			' The families are noted before the font is added, so the new family can be found
			' afterwards by a name not seen before; First throws when no such name appears.
			Dim Known() As FontFamily = PrivateFonts.Families
			Dim Ptr As IntPtr = Marshal.AllocCoTaskMem(Data.Length)
			Marshal.Copy(Data, 0, Ptr, Data.Length)
			PrivateFonts.AddMemoryFont(Ptr, Data.Length)
			Marshal.FreeCoTaskMem(Ptr)
			Data = Nothing
			Return PrivateFonts.Families.First(Function(F) Not Known.Any(Function(K) K.Name = F.Name))
		End Function

		''' <summary>
		''' Image.FromStream needs its stream to stay open, so the image is copied into a new Bitmap
		''' before the Using block closes the stream.
		''' </summary>
		Friend Function GetImage(ByVal Name As String) As Bitmap
			'Load image
			Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & "." & Name)
				If Stream Is Nothing Then Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
				Return New Bitmap(Image.FromStream(Stream))
			End Using
		End Function

		Friend Function GetIcon(ByVal Name As String) As Icon
			Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & "." & Name)
				If Stream Is Nothing Then Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
				Return New Icon(Stream)
			End Using
		End Function

		''' <summary>
		''' Picks the image of the icon that fits Size best.
		''' </summary>
		Friend Function GetIcon(ByVal Name As String, ByVal Size As Size) As Icon
			Using Stream As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream(App.NS & "." & Name)
				If Stream Is Nothing Then Throw New Exception("Dafuq?! Can't locate my own contents 0.o")
				Return New Icon(Stream, Size)
			End Using
		End Function

#Region "Message boxes"
		''' <summary>
		''' Returns at once. The box runs on a thread-pool thread, so worker threads may call this.
		''' </summary>
		Friend Sub ShowExclaimation(ByVal Message As String)
			' Only the message text is handed to the pool, and the caller never learns when or
			' whether the box was closed.
			Threading.ThreadPool.QueueUserWorkItem(AddressOf ShowExclaimation, Message)
		End Sub

		Private Sub ShowExclaimation(ByVal state As Object)
			MsgBox(DirectCast(state, String), MsgBoxStyle.Exclamation)
		End Sub
#End Region

		''' <summary>
		''' Sizes the client area to the rightmost and lowest control edges plus 12 unscaled pixels;
		''' for example, controls reaching x=300 and y=200 give a 312×212 client area.
		''' </summary>
		Friend Sub SetFormSize(ByVal Form As Form)
			Dim MaxY As Integer
			Dim MaxX As Integer
			For Each C As Control In Form.Controls
				If C.Right > MaxX Then
					' Only a PictureBox that is the form's first control counts 12 pixels
					' narrower.
					If TypeOf C Is PictureBox AndAlso Form.Controls.IndexOf(C) = 0 Then
						'Workaround an issue where the icon box cuts off it's width when changing the draw mode to Normal from Zoom
						MaxX = C.Right - 12
					Else
						MaxX = C.Right
					End If
				End If
				If C.Bottom > MaxY Then MaxY = C.Bottom
			Next
			Form.ClientSize = New Size(MaxX + 12, MaxY + 12)
		End Sub
	End Module
End Namespace
