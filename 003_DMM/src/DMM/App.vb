Imports System.Security.Cryptography
Imports System.Text
Imports DMM.UI
Imports System.IO
Imports System.Reflection
Imports System.Threading

Namespace DMM
	Friend Module App
		''' <summary>
		''' Exit codes: 0 on success, -1 for unrecognised arguments, -2 when the install progress
		''' dialog ends with anything but OK.
		''' </summary>
		Private Const err_OK As Integer = 0
		Private Const err_InvalidArgs As Integer = -1
		Private Const err_Exception As Integer = -2

		Friend Const ApplicationGUID As String = "{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}"
		Friend Const Name As String = "TelviZa DMM Tool"
		Friend Const Header As String = "TelviZa DMM Tool Setup"
		Private Const Developer As String = "Developer: Lorvolia Obvoza - alnoVel.net"
		Private Const Copyright As String = ""
		Private Const CopyrightHash As String = "0XHuSF42pkwL+4VXqpCQRg"

		Friend ReadOnly ICul As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InvariantCulture
		Friend ReadOnly SCul As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InstalledUICulture

		''' <summary>
		''' Shared by every dialog. Main must load it before any dialog is built, because DialogBase
		''' reads its button captions from it in the constructor.
		''' </summary>
		Friend ReadOnly L As New Core.LocalizationFile

		<STAThread()>
		Friend Function Main(ByVal Args() As String) As Integer
			Dim Vers As FileVersionInfo = FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly.Location)

			Dim MD5 As New MD5CryptoServiceProvider
			' Base64 text of the MD5 hash of the UTF-8 bytes of the executable's LegalCopyright
			' version field.
			Dim RuntimeHash As String = Convert.ToBase64String(MD5.ComputeHash(Encoding.UTF8.GetBytes(Vers.LegalCopyright)))

			Dim RND As New Random(Environment.TickCount)

			' On a mismatch, startup waits a random 1 to 3 seconds, shows a critical message box
			' and throws, so no dialog ever opens.
			If RuntimeHash <> "0XHuSF42pkwL+4VXqpCQRg==" Then
				Thread.Sleep(RND.Next(1000, 3000))

				MsgBox(Encoding.UTF8.GetString(Convert.FromBase64String(Copyright)), MsgBoxStyle.Critical, Header)
				Throw New InvalidProgramException
			End If

			' A .loc file in the working directory takes priority over the embedded table. Load
			' clears earlier content, so only one source is ever in effect.
			If File.Exists(Environment.CurrentDirectory & "\DMMInstaller.loc") Then
				Using File As FileStream = IO.File.OpenRead(Environment.CurrentDirectory & "\DMMInstaller.loc")
					L.Load(File)
				End Using
			Else
				Using File As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("DMM.DMMInstaller.loc")
					L.Load(File)
				End Using
			End If


			' Set after loading. Item falls back to the neutral entry when a language has no text,
			' so an unsupported culture still gets strings.
			L.Language = Globalization.CultureInfo.CurrentCulture.TwoLetterISOLanguageName

			' Failures are swallowed. SetCompatibleTextRenderingDefault, for one, throws once a
			' window already exists.
			Try
				Application.EnableVisualStyles()
			Catch
			End Try

			Try
				Application.SetCompatibleTextRenderingDefault(False)
			Catch
			End Try

			' No arguments runs the install; exactly "/U" in any case runs the uninstall; anything
			' else, such as two arguments, returns -1.
			If Args.Length = 0 Then Return Install()
			If Args.Length = 1 AndAlso Args(0).ToUpperInvariant = "/U" Then Return Uninstall()

			MsgBox("Unknown command line arguments!")
			Return err_InvalidArgs
		End Function

		Private Function Install() As Integer
			If Assembly.GetCallingAssembly IsNot Assembly.GetExecutingAssembly Then
				Throw New InvalidProgramException
			End If

			Const Step_Welcome As Integer = 0
			Const Step_Choose As Integer = 1
			Const Step_Progress As Integer = 2
			Const Step_Finished As Integer = 3

			' S is the current step. OK moves forward one step. Cancel on the choose step goes
			' back to welcome. Cancel or Abort on welcome, or Abort on choose, leaves the loop and
			' returns 0.
			Dim S As Integer = Step_Welcome
			Dim SelItems() As String = Nothing
			Dim SelLocation As String = Nothing

			Do
				Select Case S
					Case Step_Welcome
						Using D As New WelcomeDialog
							Select Case D.ShowDialog
								Case Windows.Forms.DialogResult.OK : S += 1
								Case Windows.Forms.DialogResult.Cancel : Exit Do
								Case Windows.Forms.DialogResult.Abort : Exit Do
							End Select
						End Using
					Case Step_Choose
						Using D As New InstallChooseDialog
							Select Case D.ShowDialog
								Case Windows.Forms.DialogResult.OK
									' Set only when the dialog returns OK. These values are handed
									' to the progress and finished dialogs.
									SelItems = D.SelectedItems
									SelLocation = D.InstallLocation
									S += 1
								Case Windows.Forms.DialogResult.Cancel : S -= 1
								Case Windows.Forms.DialogResult.Abort : Exit Do
							End Select
						End Using
					Case Step_Progress
						Using D As New InstallProgressDialog
							D.SelectedItems = SelItems
							D.InstallLocation = SelLocation
							Select Case D.ShowDialog
								Case Windows.Forms.DialogResult.OK : S += 1
								' Any result other than OK, including closing the window, shows
								' the abort dialog for the chosen location and returns -2 without
								' showing the finished step.
								Case Else
									Using D2 As New AbortInstallDialog
										D2.InstallLocation = SelLocation
										D2.ShowDialog()
									End Using
									Return err_Exception
							End Select
						End Using
					Case Step_Finished
						Using D As New InstallFinishedDialog
							D.SelectedItems = SelItems
							D.InstallLocation = SelLocation
							D.ShowDialog()
							' The finished dialog's result is ignored, and Install returns 0 after
							' it.
							Exit Do
						End Using
					Case Else : Exit Do
				End Select
			Loop

			Return err_OK
		End Function

		Private Function Uninstall() As Integer
			If Assembly.GetCallingAssembly IsNot Assembly.GetExecutingAssembly Then
				Throw New InvalidProgramException
			End If

			Using Dialog As New UninstallDialog
				Call Dialog.ShowDialog()
			End Using

			Return err_OK
		End Function
	End Module
End Namespace
