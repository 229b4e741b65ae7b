Imports System.Reflection
Imports Microsoft.Win32

' The tests share the Setup's texts, the registry and the folder beside the running program.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What every Setup test needs: the Setup's own texts loaded and its LZMA resolver attached (both
''' are done by TelviZa.App.MainInternal, which sits behind the start's hash checks), and a way to
''' drive modal dialogs and the message boxes they open.
''' </summary>
Public MustInherit Class SetupTestBase
    Protected Const UninstallRoot As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall"
    Protected Const EntryName As String = "{E694F57A-E47B-4d09-B2F0-958C3B12B4DB}"
    Private Shared Prepared As Boolean

    ''' <summary>Folder the Setup takes as its own (beside the running executable).</summary>
    Protected Shared ReadOnly SetupDir As String = Path.GetDirectoryName(Application.ExecutablePath)
    Protected Shared ReadOnly StartMenuLink As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.StartMenu), "DMM Tool.lnk")
    Protected Shared ReadOnly DesktopLink As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), "DMM Tool.lnk")

    Protected Sub New()
        If Prepared Then Return
        Prepared = True
        LoadTexts()
        Dim Resolver As MethodInfo = GetType(TelviZa.App).GetMethod("AssemblyMissing", BindingFlags.NonPublic Or BindingFlags.Static)
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, DirectCast([Delegate].CreateDelegate(GetType(ResolveEventHandler), Resolver), ResolveEventHandler)
    End Sub

    Protected Shared Sub LoadTexts()
        Using Stream As Stream = GetType(TelviZa.App).Assembly.GetManifestResourceStream("TelviZa.Setup.loc")
            TelviZa.App.L.Load(Stream)
        End Using
        TelviZa.App.L.Language = ""
    End Sub

    Protected Shared Function Find(Of T As Control)(Parent As Control) As List(Of T)
        Dim Result As New List(Of T)
        For Each C As Control In Parent.Controls
            If TypeOf C Is T Then Result.Add(DirectCast(C, T))
            Result.AddRange(Find(Of T)(C))
        Next
        Return Result
    End Function

    Protected Shared Function FindButton(Parent As Control, Text As String) As Button
        Return Find(Of Button)(Parent).First(Function(B) B.Text.Replace("&", "") = Text)
    End Function

    ''' <summary>
    ''' Shows Dialog modally and runs Action once it is up; while it is shown, every message box
    ''' that opens is answered with the button named Answer.
    ''' </summary>
    Protected Shared Function ShowDialog(Dialog As Form, Action As Action, Optional Answer As String = "OK") As DialogResult
        ' Two timers, since a timer does not tick again while its own Tick handler runs (Action
        ' may open a message box).
        Using Boxes As New Timer With {.Interval = 100}, Start As New Timer With {.Interval = 100}
            AddHandler Boxes.Tick, Sub()
                                       For Each F As Form In Application.OpenForms.Cast(Of Form).ToArray
                                           If F IsNot Dialog AndAlso F.Visible Then FindButton(F, Answer).PerformClick()
                                       Next
                                   End Sub
            AddHandler Start.Tick, Sub()
                                       If Not Dialog.Visible Then Return
                                       Start.Stop()
                                       If Action IsNot Nothing Then Action()
                                   End Sub
            Boxes.Start()
            Start.Start()
            Return Dialog.ShowDialog()
        End Using
    End Function

    ''' <summary>Mono's registry has no Uninstall key under HKLM; the tests make it.</summary>
    Protected Shared Function OpenUninstallRoot() As RegistryKey
        Return Registry.LocalMachine.CreateSubKey(UninstallRoot)
    End Function

    Protected Shared Function TempFolder() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath, "setup-test-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Dir)
        Return Dir
    End Function
End Class
