' Stand-in for the DMX repository's UI framework (module, page and control bases, the admin
' panel, the request's query) and its common helpers (Globals, Hash, Cryptographer, the ReadValue
' extension, WebRequest) and the entry selector control.
Imports System.Runtime.CompilerServices
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Common

Namespace Welnovel.DNN.Modules.DMX.UI
  Public Enum ViewType
    Collections = 0
    Categories = 1
    Tags = 2
  End Enum

  ''' <summary>The entry, category and view that the request asks for.</summary>
  Public Class Query
    Private _requestedEntry As EntryInfo

    Public Property PortalId As Integer
    Public Property EntryId As Integer = -1
    Public Property CategoryId As Integer = -1
    Public Property ViewType As ViewType = ViewType.Collections

    Public Sub New(PortalId As Integer, Request As HttpRequest)
      Me.PortalId = PortalId
      Request.Params.ReadValue("EntryId", EntryId)
      Request.Params.ReadValue("CategoryId", CategoryId)
      [Enum].TryParse(Request.Params("ViewType"), True, ViewType)
    End Sub

    Public ReadOnly Property RequestedEntry As EntryInfo
      Get
        If _requestedEntry Is Nothing Then _requestedEntry = EntriesController.GetEntry(PortalId, EntryId)
        Return _requestedEntry
      End Get
    End Property
  End Class

  Public Class ModuleBase
    Inherits DotNetNuke.Entities.Modules.PortalModuleBase

    Private _user As AccountConfig.DMXUser
    Private _query As Query

    Public Property User As AccountConfig.DMXUser
      Get
        If _user Is Nothing Then _user = AccountConfig.DMXUser.GetCurrentUser()
        Return _user
      End Get
      Set(value As AccountConfig.DMXUser)
        _user = value
      End Set
    End Property

    Public Property Query As Query
      Get
        If _query Is Nothing Then _query = New Query(PortalId, Request)
        Return _query
      End Get
      Set(value As Query)
        _query = value
      End Set
    End Property

    Public ReadOnly Property Portal As DotNetNuke.Entities.Portals.PortalSettings
      Get
        Return PortalSettings
      End Get
    End Property

    Public ReadOnly Property Locale As String
      Get
        Return Threading.Thread.CurrentThread.CurrentUICulture.Name
      End Get
    End Property

    Public ReadOnly Property AppPath As String
      Get
        Return DotNetNuke.Common.Globals.ApplicationPath
      End Get
    End Property
  End Class

  ''' <summary>A module screen that only users with RequiredPermission ("HOST", "ADMIN") may open.</summary>
  Public Class AdminPanel
    Inherits ModuleBase

    Public Overridable ReadOnly Property RequiredPermission As String
      Get
        Return "ADMIN"
      End Get
    End Property

    Protected Overrides Sub OnInit(e As EventArgs)
      Dim info As DotNetNuke.Entities.Users.UserInfo = UserInfo
      If Not (info.IsSuperUser OrElse (RequiredPermission = "ADMIN" AndAlso info.IsAdmin)) Then Throw New UnauthorizedAccessException("Access denied: " & RequiredPermission & " permission required")
      MyBase.OnInit(e)
    End Sub
  End Class

  Public Class PageBase
    Inherits DotNetNuke.Framework.PageBase

    Public Shadows ReadOnly Property User As AccountConfig.DMXUser
      Get
        Return AccountConfig.DMXUser.GetCurrentUser()
      End Get
    End Property
  End Class

  Public Class ControlBase
    Inherits UserControl

    Public ReadOnly Property PortalId As Integer
      Get
        Return DotNetNuke.Entities.Portals.PortalSettings.Current().PortalId
      End Get
    End Property
  End Class

  Public Class Utilities
    ''' <summary>Links the repository's module.css in the page's head once.</summary>
    Public Shared Sub AddModuleCss(page As Page)
      If page.Header Is Nothing OrElse page.Items("DMXModuleCss") IsNot Nothing Then Return
      page.Items("DMXModuleCss") = True
      page.Header.Controls.Add(New LiteralControl("<link rel=""stylesheet"" type=""text/css"" href=""" & DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/module.css") & """ />"))
    End Sub

    Public Shared Function GetLoadingPanelClientTemplate(AppPath As String) As ComponentArt.Web.UI.ClientTemplate
      Return New ComponentArt.Web.UI.ClientTemplate With {.ID = "LoadingPanel", .Text = "<img src=""" & AppPath & "/DesktopModules/Welnovel/DMX/images/loading.gif"" alt="""" /> Loading..."}
    End Function
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Controls
  ''' <summary>A drop-down of the portal's entries (of EntryTypes, a ";" list; "" for all).</summary>
  Public Class FileDropDownSelect
    Inherits DropDownList

    Private _selectedEntryId As Integer = -1

    Public Property EntryTypes As String = ""

    Public Property SelectedEntryId As Integer
      Get
        If SelectedValue <> "" Then Return CInt(SelectedValue)
        Return _selectedEntryId
      End Get
      Set(value As Integer)
        _selectedEntryId = value
        If Items.FindByValue(value.ToString) IsNot Nothing Then SelectedValue = value.ToString
      End Set
    End Property

    Public Overrides Sub DataBind()
      Dim portalId As Integer = DotNetNuke.Entities.Portals.PortalSettings.Current().PortalId
      Items.Clear()
      Items.Add(New ListItem(EntriesController.GetRootEntry(portalId).Title, "0"))
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT EntryId, Title, EntryType FROM DMX_Entries WHERE PortalId=@p0 AND Deleted=0 AND Hidden=0 ORDER BY Title", portalId).Rows
        If EntryTypes = "" OrElse (";" & EntryTypes & ";").Contains(";" & CStr(row("EntryType")) & ";") Then Items.Add(New ListItem(CStr(row("Title")) & " (" & CStr(row("EntryType")) & ")", row("EntryId").ToString))
      Next
      SelectedEntryId = _selectedEntryId
    End Sub
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX
  Public Class Configuration
    Public Shared Function GetConfiguration() As Configuration
      Return New Configuration
    End Function

    ''' <summary>This installation's key, made once and kept in the host's settings.</summary>
    Public Function InstallationKey() As String
      Dim key As Object = SqliteHelper.ExecuteScalar("SELECT SettingValue FROM DMX_Settings WHERE PortalId=-1 AND SettingName='InstallationKey'")
      If key Is Nothing Then
        key = Guid.NewGuid.ToString
        SqliteHelper.ExecuteNonQuery("INSERT INTO DMX_Settings (PortalId, SettingName, SettingValue) VALUES (-1, 'InstallationKey', @p0)", key)
      End If
      Return CStr(key)
    End Function
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Common
  Public Module ReadValueExtensions
    ' Each ReadValue leaves the value as it is when the key is missing or does not parse.
    <Extension()> Public Sub ReadValue(values As Collections.Specialized.NameValueCollection, key As String, ByRef value As Integer)
      Dim parsed As Integer
      If Integer.TryParse(values(key), parsed) Then value = parsed
    End Sub

    <Extension()> Public Sub ReadValue(values As Hashtable, key As String, ByRef value As Integer)
      Dim parsed As Integer
      If Integer.TryParse(CStr(values(key)), parsed) Then value = parsed
    End Sub

    <Extension()> Public Sub ReadValue(values As Hashtable, key As String, ByRef value As String)
      If values.ContainsKey(key) Then value = CStr(values(key))
    End Sub

    <Extension()> Public Sub ReadValue(values As Hashtable, key As String, ByRef value As Boolean)
      Dim parsed As Boolean
      If Boolean.TryParse(CStr(values(key)), parsed) Then value = parsed
    End Sub
  End Module

  Public Class Globals
    Public Shared Sub SaveTextToFile(FileName As String, Text As String)
      IO.File.WriteAllText(FileName, Text)
    End Sub

    Public Shared Function GetDotNetNukeHostSetting(SettingName As String) As Object
      Return SqliteHelper.ExecuteScalar("SELECT SettingValue FROM HostSettings WHERE SettingName=@p0", SettingName)
    End Function
  End Class

  Public Class Hash
    ''' <summary>SHA-256 of the UTF-8 text, as Base64.</summary>
    Public Shared Function ComputeHash(Data As String) As String
      Using sha As System.Security.Cryptography.SHA256 = System.Security.Cryptography.SHA256.Create()
        Return Convert.ToBase64String(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(Data)))
      End Using
    End Function
  End Class

  ''' <summary>Encrypts with the given public key (RSA, PKCS#1 blocks) and encodes the result.</summary>
  Public Class Cryptographer
    Public Enum Algorithm
      RSA
    End Enum

    Public Enum EncodingType
      HEX
      BASE64
    End Enum

    Private ReadOnly _key As String
    Private ReadOnly _encoding As EncodingType

    Public Sub New(Algorithm As Algorithm, Key As String, Encoding As EncodingType)
      _key = Key
      _encoding = Encoding
    End Sub

    Public Property Content As String = ""

    Public Function EncryptString(PlainText As String) As Boolean
      Try
        Using rsa As New System.Security.Cryptography.RSACryptoServiceProvider
          rsa.FromXmlString(_key)
          Dim data As Byte() = Text.Encoding.UTF8.GetBytes(PlainText)
          Dim blockSize As Integer = rsa.KeySize \ 8 - 11
          Dim result As New IO.MemoryStream
          For offset As Integer = 0 To data.Length - 1 Step blockSize
            Dim block As Byte() = rsa.Encrypt(data.Skip(offset).Take(blockSize).ToArray, False)
            result.Write(block, 0, block.Length)
          Next
          Content = If(_encoding = EncodingType.HEX, BitConverter.ToString(result.ToArray).Replace("-", ""), Convert.ToBase64String(result.ToArray))
        End Using
        Return True
      Catch ex As Exception
        Content = ex.Message
        Return False
      End Try
    End Function
  End Class

  Public Class WebPage
    Public Property BodyContents As String = ""
  End Class

  ''' <summary>
  ''' A real HTTP POST of the added fields. The appSetting "WebRequest.Host" (host:port), when set,
  ''' sends every request to that host instead of the one in Url.
  ''' </summary>
  Public Class WebRequest
    Public Enum PostModeType
      HiddenPost
    End Enum

    Private ReadOnly _postData As New Collections.Specialized.NameValueCollection

    Public Property Url As String = ""
    Public Property PostMode As PostModeType

    Public Sub AddPostdata(Name As String, Value As String)
      _postData.Add(Name, Value)
    End Sub

    Public Function GetResponsePage() As WebPage
      Dim page As New WebPage
      Dim target As New UriBuilder(Url)
      Dim host As String = System.Configuration.ConfigurationManager.AppSettings("WebRequest.Host")
      If host <> "" Then
        target.Host = host.Split(":"c)(0)
        target.Port = If(host.Contains(":"), CInt(host.Split(":"c)(1)), 80)
      End If
      Try
        Using client As New Net.WebClient
          Dim html As String = Text.Encoding.UTF8.GetString(client.UploadValues(target.Uri, "POST", _postData))
          Dim body As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(html, "(?si)<body[^>]*>(.*)</body>")
          page.BodyContents = If(body.Success, body.Groups(1).Value, html).Trim
        End Using
      Catch ex As Net.WebException
        page.BodyContents = ""
      End Try
      Return page
    End Function
  End Class
End Namespace
