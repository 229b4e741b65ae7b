Imports System.Net
Imports System.Text

Namespace TelviZa.Core

  ''' <summary>
  ''' Talks to the web servers: error and feedback reports, update check.
  ''' </summary>
  Friend NotInheritable Class Online

    Private Sub New()
      MyBase.New()
    End Sub

    ''' <summary>
    ''' Facts about the program and the system that go with every report. Keys are padded to 10
    ''' characters; the callers add "Name      ", "EMail     ", "Feedback  " and "Exception ".
    ''' </summary>
    Friend Shared Function GetSystemInfoCollection() As Dictionary(Of String, String)
      Dim Asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
      Dim Info As New Dictionary(Of String, String)
      Info.Add("Program   ", Asm.GetName().Name)
      Info.Add("Version   ", FileVersionInfo.GetVersionInfo(Asm.Location).FileVersion)
      Info.Add("InstallID ", Settings.InstallGUID.ToString("B"))
      Info.Add("OS        ", Environment.OSVersion.VersionString)
      Info.Add("Runtime   ", OS.Runtime.ToString() & " " & Environment.Version.ToString())
      Return Info
    End Function

    ''' <summary>
    ''' Posts Form as an HTML form (field names without the padding) to Url and returns the
    ''' server's reply; a reply starting with "200 OK" means success.
    ''' </summary>
    Friend Shared Function SendForm(ByVal Form As Dictionary(Of String, String), ByVal Url As Uri) As String
      Dim Body As New StringBuilder
      For Each Item As KeyValuePair(Of String, String) In Form
        If Body.Length > 0 Then Body.Append("&"c)
        Body.Append(Uri.EscapeDataString(Item.Key.Trim())).Append("="c).Append(Uri.EscapeDataString(If(Item.Value, "")))
      Next
      Dim Data() As Byte = Encoding.UTF8.GetBytes(Body.ToString())

      Dim Request As HttpWebRequest = DirectCast(WebRequest.Create(Url), HttpWebRequest)
      Request.Method = "POST"
      Request.ContentType = "application/x-www-form-urlencoded; charset=utf-8"
      Request.ContentLength = Data.Length
      Using Stream As IO.Stream = Request.GetRequestStream()
        Stream.Write(Data, 0, Data.Length)
      End Using
      Using Response As WebResponse = Request.GetResponse()
        Using Reader As New IO.StreamReader(Response.GetResponseStream(), Encoding.UTF8)
          Return Reader.ReadToEnd()
        End Using
      End Using
    End Function

    ''' <summary>
    ''' Asks the update server at Url for the newest version (reply "200 OK" and the version on
    ''' the next line) and tells whether it is newer than this program.
    ''' Any failure counts as "no update".
    ''' </summary>
    Friend Shared Function UpdateCheck(ByVal Url As String) As Boolean
      Try
        Dim Reply As String = SendForm(GetSystemInfoCollection(), New Uri(Url))
        If Not Reply.StartsWith("200 OK", StringComparison.OrdinalIgnoreCase) Then Return False
        Dim Latest As New Version(Reply.Substring(6).Trim())
        Dim Own As New Version(FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).FileVersion)
        Return Latest > Own
      Catch
        Return False
      End Try
    End Function

  End Class
End Namespace
