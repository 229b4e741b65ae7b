Imports Microsoft.Win32

Namespace TelviZa.Core

  ''' <summary>
  ''' The user's settings of the DMM Tool and its setup, kept in the registry under
  ''' HKCU\Software\DMM Tool (one value each, named like the property).
  ''' </summary>
  Friend NotInheritable Class Settings
    Private Const KeyName As String = "Software\DMM Tool"

    Private Sub New()
      MyBase.New()
    End Sub

#Region "Registry access"
    Private Shared Function GetValue(ByVal Name As String, ByVal DefaultValue As Object) As Object
      Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyName, False)
        If Key Is Nothing Then Return DefaultValue
        Dim Value As Object = Key.GetValue(Name, Nothing)
        If Value Is Nothing Then Return DefaultValue
        Return Value
      End Using
    End Function

    Private Shared Sub SetValue(ByVal Name As String, ByVal Value As Object, ByVal Kind As RegistryValueKind)
      Using Key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)
        Key.SetValue(Name, Value, Kind)
      End Using
    End Sub

    Private Shared Function GetString(ByVal Name As String, ByVal DefaultValue As String) As String
      Return CStr(GetValue(Name, DefaultValue))
    End Function

    Private Shared Function GetInteger(ByVal Name As String, ByVal DefaultValue As Integer) As Integer
      Return CInt(GetValue(Name, DefaultValue))
    End Function
#End Region

#Region "Setup"
    ''' <summary>
    ''' Identifies this installation; Nothing (Guid.Empty) until the setup has created one.
    ''' </summary>
    Friend Shared Property InstallGUID As Guid
      Get
        Dim Result As Guid
        If Guid.TryParse(GetString("InstallGUID", ""), Result) Then Return Result
        Return Guid.Empty
      End Get
      Set(ByVal value As Guid)
        SetValue("InstallGUID", value.ToString("B"), RegistryValueKind.String)
      End Set
    End Property

    ''' <summary>
    ''' Name last entered in an error or feedback report.
    ''' </summary>
    Friend Shared Property LastUser As String
      Get
        Return GetString("LastUser", "")
      End Get
      Set(ByVal value As String)
        SetValue("LastUser", If(value, ""), RegistryValueKind.String)
      End Set
    End Property

    ''' <summary>
    ''' E-mail address last entered in an error or feedback report.
    ''' </summary>
    Friend Shared Property LastMail As String
      Get
        Return GetString("LastMail", "")
      End Get
      Set(ByVal value As String)
        SetValue("LastMail", If(value, ""), RegistryValueKind.String)
      End Set
    End Property
#End Region

#Region "DMM Tool"
    ''' <summary>
    ''' Device type preselected when connecting; "" when none was chosen.
    ''' </summary>
    Friend Shared Property DefaultDevice As String
      Get
        Return GetString("DefaultDevice", "")
      End Get
      Set(ByVal value As String)
        SetValue("DefaultDevice", If(value, ""), RegistryValueKind.String)
      End Set
    End Property

    ''' <summary>
    ''' True: look for updates at start; False: never; UseDefault: not decided yet.
    ''' </summary>
    Friend Shared Property UpdateCheck As TriState
      Get
        Return CType(GetInteger("UpdateCheck", TriState.UseDefault), TriState)
      End Get
      Set(ByVal value As TriState)
        SetValue("UpdateCheck", CInt(value), RegistryValueKind.DWord)
      End Set
    End Property

    ''' <summary>
    ''' Folder the automatic save writes to; the desktop unless set.
    ''' </summary>
    Friend Shared Property AutoSavePath As String
      Get
        Return GetString("AutoSavePath", Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
      End Get
      Set(ByVal value As String)
        SetValue("AutoSavePath", value, RegistryValueKind.String)
      End Set
    End Property

    ''' <summary>
    ''' Interval of the automatic save in milliseconds.
    ''' </summary>
    Friend Shared Property AutoSaveInterval As Integer
      Get
        Return GetInteger("AutoSaveInterval", 10000)
      End Get
      Set(ByVal value As Integer)
        SetValue("AutoSaveInterval", value, RegistryValueKind.DWord)
      End Set
    End Property

    Friend Shared Property PauseModifier As Keys
      Get
        Return CType(GetInteger("PauseModifier", Keys.None), Keys)
      End Get
      Set(ByVal value As Keys)
        SetValue("PauseModifier", CInt(value), RegistryValueKind.DWord)
      End Set
    End Property

    Friend Shared Property PauseKey As Keys
      Get
        Return CType(GetInteger("PauseKey", Keys.None), Keys)
      End Get
      Set(ByVal value As Keys)
        SetValue("PauseKey", CInt(value), RegistryValueKind.DWord)
      End Set
    End Property

    Friend Shared Property TriggerModifier As Keys
      Get
        Return CType(GetInteger("TriggerModifier", Keys.None), Keys)
      End Get
      Set(ByVal value As Keys)
        SetValue("TriggerModifier", CInt(value), RegistryValueKind.DWord)
      End Set
    End Property

    Friend Shared Property TriggerKey As Keys
      Get
        Return CType(GetInteger("TriggerKey", Keys.None), Keys)
      End Get
      Set(ByVal value As Keys)
        SetValue("TriggerKey", CInt(value), RegistryValueKind.DWord)
      End Set
    End Property
#End Region

  End Class
End Namespace
