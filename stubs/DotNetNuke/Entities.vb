' Stand-in for DotNetNuke.Entities (portals, users, modules, module actions) and
' DotNetNuke.Security: rows of the site's SQLite database, the signed-in user from the sign-in cookie.
Imports System.Web.UI
Imports DotNetNuke.Data
Imports DotNetNuke.Common

Namespace DotNetNuke.Entities.Portals
  Public Class PortalAliasInfo
    Public Property HTTPAlias As String
  End Class

  Public Class PortalSettings
    Public Property PortalId As Integer
    Public Property PortalName As String
    Public Property HomeDirectory As String
    Public Property PortalAlias As New PortalAliasInfo
    Public Property ActiveTabId As Integer = -1

    Public ReadOnly Property HomeDirectoryMapPath As String
      Get
        Return IO.Path.Combine(Globals.ApplicationMapPath, HomeDirectory.Trim("/"c)) & IO.Path.DirectorySeparatorChar
      End Get
    End Property

    Public Shared Function GetPortalSettings(portalId As Integer) As PortalSettings
      Dim row As DataRow = SqliteHelper.ExecuteTable("SELECT PortalName, HomeDirectory, HTTPAlias FROM Portals WHERE PortalID=@p0", portalId).Rows(0)
      Dim ps As New PortalSettings With {.PortalId = portalId, .PortalName = CStr(row("PortalName")), .HomeDirectory = CStr(row("HomeDirectory"))}
      ps.PortalAlias.HTTPAlias = CStr(row("HTTPAlias"))
      Return ps
    End Function

    ''' <summary>The request's portal (of its tab, else portal 0), kept for the request.</summary>
    Public Shared Function Current() As PortalSettings
      Dim context As HttpContext = HttpContext.Current
      If context Is Nothing Then Return GetPortalSettings(0)
      Dim ps As PortalSettings = CType(context.Items("PortalSettings"), PortalSettings)
      If ps Is Nothing Then
        ' The portal is chosen by the tabid query value, and portal 0 is used when the tab is
        ' absent or unknown, whereas DotNetNuke works out the request's portal from the portal
        ' alias in the requested URL.
        Dim tabId As Integer = -1
        Integer.TryParse(If(context.Request.QueryString("tabid"), context.Request.QueryString("TabId")), tabId)
        Dim portalId As Object = SqliteHelper.ExecuteScalar("SELECT PortalID FROM Tabs WHERE TabID=@p0", tabId)
        ps = GetPortalSettings(If(portalId Is Nothing, 0, CInt(portalId)))
        ps.ActiveTabId = tabId
        context.Items("PortalSettings") = ps
      End If
      Return ps
    End Function
  End Class
End Namespace

Namespace DotNetNuke.Entities.Users
  Public Class UserInfo
    Public Property UserID As Integer = -1
    Public Property PortalID As Integer
    Public Property Username As String = ""
    Public Property DisplayName As String = ""
    Public Property Email As String = ""
    Public Property IsSuperUser As Boolean
    Public Property IsAdmin As Boolean
  End Class

  Public Class UserController
    Public Const CookieName As String = "dnnuser"

    Private Shared Function Find(where As String, value As Object) As UserInfo
      Dim table As DataTable = SqliteHelper.ExecuteTable("SELECT UserID, PortalID, Username, DisplayName, Email, IsSuperUser, IsAdmin FROM Users WHERE " & where & "=@p0", value)
      If table.Rows.Count = 0 Then Return Nothing
      Dim row As DataRow = table.Rows(0)
      Return New UserInfo With {.UserID = CInt(row("UserID")), .PortalID = CInt(row("PortalID")), .Username = CStr(row("Username")), .DisplayName = CStr(row("DisplayName")), .Email = CStr(row("Email")), .IsSuperUser = CBool(row("IsSuperUser")), .IsAdmin = CBool(row("IsAdmin"))}
    End Function

    ''' <summary>
    ''' PortalId is ignored in this stub, so the user is matched on UserID alone, whereas
    ''' DotNetNuke's GetUser looks the user up within the given portal.
    ''' </summary>
    Public Function GetUser(PortalId As Integer, UserId As Integer) As UserInfo
      Return Find("UserID", UserId)
    End Function

    ''' <summary>The user named by the sign-in cookie; anonymous is user -1.</summary>
    Public Shared Function GetCurrentUserInfo() As UserInfo
      Dim context As HttpContext = HttpContext.Current
      If context Is Nothing Then Return New UserInfo
      Dim user As UserInfo = CType(context.Items("UserInfo"), UserInfo)
      If user Is Nothing Then
        Dim cookie As HttpCookie = context.Request.Cookies(CookieName)
        If cookie IsNot Nothing AndAlso cookie.Value <> "" Then user = Find("Username", cookie.Value)
        If user Is Nothing Then user = New UserInfo
        context.Items("UserInfo") = user
      End If
      Return user
    End Function
  End Class
End Namespace

Namespace DotNetNuke.Security
  Public Enum SecurityAccessLevel
    View = 0
    Edit = 1
    Admin = 2
    Host = 3
  End Enum

  Public Class PortalSecurity
    Public Enum FilterFlag
      NoScripting = 4
    End Enum

    ''' <summary>NoScripting removes script and style blocks, event attributes and javascript: URLs.</summary>
    Public Function InputFilter(UserInput As String, FilterType As FilterFlag) As String
      ' Only the NoScripting flag exists and is acted on in this stub, whereas DotNetNuke's
      ' FilterFlag also has flags such as NoMarkup, NoSQL and NoAngleBrackets that InputFilter
      ' applies.
      If (FilterType And FilterFlag.NoScripting) = FilterFlag.NoScripting Then
        UserInput = Text.RegularExpressions.Regex.Replace(UserInput, "(?si)<(script|object|applet|iframe)\b.*?(</\1\s*>|$)", "")
        UserInput = Text.RegularExpressions.Regex.Replace(UserInput, "(?i)\s+on\w+\s*=\s*(""[^""]*""|'[^']*'|[^\s>]+)", "")
        UserInput = Text.RegularExpressions.Regex.Replace(UserInput, "(?i)javascript\s*:", "")
      End If
      Return UserInput
    End Function
  End Class
End Namespace

Namespace DotNetNuke.Entities.Modules.Actions
  Public Class ModuleAction
    Public Property Title As String
    Public Property Url As String
    Public Property Secure As Security.SecurityAccessLevel
    Public Property Visible As Boolean
  End Class

  Public Class ModuleActionCollection
    Inherits List(Of ModuleAction)

    ''' <summary>
    ''' ID, CmdName, CmdArg, Icon, UseActionEvent and NewWindow are ignored here, and only Title,
    ''' Url, Secure and Visible are kept, whereas DotNetNuke's ModuleAction stores all of them.
    ''' </summary>
    Public Overloads Function Add(ID As Integer, Title As String, CmdName As String, CmdArg As String, Icon As String, Url As String, UseActionEvent As Boolean, Secure As Security.SecurityAccessLevel, Visible As Boolean, NewWindow As Boolean) As ModuleAction
      Dim action As New ModuleAction With {.Title = Title, .Url = Url, .Secure = Secure, .Visible = Visible}
      Add(action)
      Return action
    End Function
  End Class
End Namespace

Namespace DotNetNuke.Entities.Modules
  Public Interface IActionable
    ReadOnly Property ModuleActions As Actions.ModuleActionCollection
  End Interface

  Public Class ModuleInfo
    Public Property ModuleID As Integer
    Public Property TabID As Integer
    Public Property ModuleTitle As String
  End Class

  Public Class ModuleController
    Public Function GetModuleSettings(ModuleId As Integer) As Hashtable
      Dim settings As New Hashtable
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT SettingName, SettingValue FROM ModuleSettings WHERE ModuleID=@p0", ModuleId).Rows
        settings(CStr(row(0))) = CStr(row(1))
      Next
      Return settings
    End Function

    Public Sub UpdateModuleSetting(ModuleId As Integer, SettingName As String, SettingValue As String)
      SqliteHelper.ExecuteNonQuery("INSERT OR REPLACE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", ModuleId, SettingName, SettingValue)
    End Sub
  End Class

  ''' <summary>Base of a module's controls; the host page sets ModuleConfiguration.</summary>
  Public Class PortalModuleBase
    Inherits UserControl

    Private _localResourceFile As String
    Private _nextActionId As Integer = -1

    Public Property ModuleConfiguration As ModuleInfo

    Public ReadOnly Property PortalSettings As Portals.PortalSettings
      Get
        Return Portals.PortalSettings.Current()
      End Get
    End Property

    Public ReadOnly Property PortalId As Integer
      Get
        Return PortalSettings.PortalId
      End Get
    End Property

    Public ReadOnly Property TabId As Integer
      Get
        Return If(ModuleConfiguration Is Nothing, PortalSettings.ActiveTabId, ModuleConfiguration.TabID)
      End Get
    End Property

    Public ReadOnly Property ModuleId As Integer
      Get
        Return If(ModuleConfiguration Is Nothing, -1, ModuleConfiguration.ModuleID)
      End Get
    End Property

    Public ReadOnly Property UserInfo As Users.UserInfo
      Get
        Return Users.UserController.GetCurrentUserInfo()
      End Get
    End Property

    Public ReadOnly Property UserId As Integer
      Get
        Return UserInfo.UserID
      End Get
    End Property

    Public Property LocalResourceFile As String
      Get
        If _localResourceFile Is Nothing Then _localResourceFile = TemplateSourceDirectory & "/" & Services.Localization.Localization.LocalResourceDirectory & "/" & IO.Path.GetFileName(AppRelativeVirtualPath)
        Return _localResourceFile
      End Get
      Set(value As String)
        _localResourceFile = value
      End Set
    End Property

    Public Function EditUrl(ControlKey As String) As String
      Return Globals.NavigateURL(TabId, ControlKey, "mid=" & ModuleId.ToString)
    End Function

    Public Function GetNextActionID() As Integer
      _nextActionId += 1
      Return _nextActionId
    End Function
  End Class

  Public Class ModuleSettingsBase
    Inherits PortalModuleBase

    Public Overridable Sub LoadSettings()
    End Sub

    Public Overridable Sub UpdateSettings()
    End Sub
  End Class
End Namespace
