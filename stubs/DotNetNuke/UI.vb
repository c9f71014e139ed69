' Stand-in for DotNetNuke's page framework: PageBase, the client API, the label control, and the
' host page (Default.aspx) and sign-in page of the stand-in site.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Users

Namespace DotNetNuke.UI.Utilities
  Public Class ClientAPI
    Public Enum ClientNamespaceReferences
      dnn
    End Enum

    ''' <summary>
    ''' Fixed False in this stub, so client script always counts as available; DotNetNuke decides
    ''' this from the site's configuration and the requesting browser.
    ''' </summary>
    Public Shared Function ClientAPIDisabled() As Boolean
      Return False
    End Function

    Public Shared Sub RegisterClientReference(objPage As Page, eRef As ClientNamespaceReferences)
      ' This stub only declares an empty window object named after the enum value, whereas
      ' DotNetNuke registers the client library's script files for that namespace.
      objPage.ClientScript.RegisterClientScriptBlock(GetType(ClientAPI), eRef.ToString, "window." & eRef.ToString & " = window." & eRef.ToString & " || {};", True)
    End Sub
  End Class

  Public Class DNNClientAPI
    ''' <summary>Runs the script when the page's body has loaded.</summary>
    Public Shared Sub AddBodyOnloadEventHandler(objPage As Page, strJSFunction As String)
      objPage.ClientScript.RegisterStartupScript(GetType(DNNClientAPI), strJSFunction, "window.addEventListener('load', function () { " & strJSFunction & " });", True)
    End Sub
  End Class
End Namespace

Namespace DotNetNuke.UI.UserControls
  ''' <summary>A caption from the resources of the module control that holds it, with its help as tooltip.</summary>
  Public Class LabelControl
    Inherits UserControl

    Public Property ResourceKey As String = ""
    Public Property ControlName As String = ""
    Public Property Suffix As String = ""

    Protected Overrides Sub Render(writer As HtmlTextWriter)
      Dim parent As Control = Me.Parent
      While parent IsNot Nothing AndAlso Not TypeOf parent Is PortalModuleBase
        parent = parent.Parent
      End While
      Dim file As String = If(parent Is Nothing, "", CType(parent, PortalModuleBase).LocalResourceFile)
      Dim target As Control = If(ControlName = "", Nothing, NamingContainer.FindControl(ControlName))
      writer.Write("<label class=""SubHead""" & If(target Is Nothing, "", " for=""" & target.ClientID & """") & " title=""" & HttpUtility.HtmlAttributeEncode(Services.Localization.Localization.GetString(ResourceKey & ".Help", file)) & """>")
      writer.Write(HttpUtility.HtmlEncode(Services.Localization.Localization.GetString(ResourceKey, file)) & Suffix & "</label>")
    End Sub
  End Class
End Namespace

Namespace DotNetNuke.Framework
  Public Class PageBase
    Inherits Page

    Public ReadOnly Property PortalSettings As Entities.Portals.PortalSettings
      Get
        Return Entities.Portals.PortalSettings.Current()
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Default.aspx?tabid=T renders the tab's modules, each in a container with its title and the
  ''' actions the user may see; with mid=M and ctl=KEY only module M, with the control registered
  ''' under KEY (Settings gets Update and Cancel).
  ''' </summary>
  Public Class DefaultPage
    Inherits PageBase

    Protected ContentPane As PlaceHolder
    Private _settingsControl As ModuleSettingsBase

    Protected Overrides Sub OnInit(e As EventArgs)
      MyBase.OnInit(e)
      Dim tabId As Integer = PortalSettings.ActiveTabId
      Dim ctlKey As String = If(Request.QueryString("ctl"), "")
      Dim mid As String = If(Request.QueryString("mid"), "")
      Dim user As UserInfo = UserController.GetCurrentUserInfo()
      Title = CStr(SqliteHelper.ExecuteScalar("SELECT TabName FROM Tabs WHERE TabID=@p0", tabId))
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT ModuleID, ModuleTitle FROM Modules WHERE TabID=@p0 ORDER BY ViewOrder", tabId).Rows
        Dim info As New ModuleInfo With {.ModuleID = CInt(row("ModuleID")), .TabID = tabId, .ModuleTitle = CStr(row("ModuleTitle"))}
        If ctlKey <> "" AndAlso mid <> info.ModuleID.ToString Then Continue For
        Dim container As New Panel With {.ID = "ctr" & info.ModuleID.ToString, .CssClass = "DNNContainer"}
        ContentPane.Controls.Add(container)
        container.Controls.Add(New LiteralControl("<h2 class=""Head"">" & HttpUtility.HtmlEncode(info.ModuleTitle) & "</h2>"))
        Dim actions As New PlaceHolder
        container.Controls.Add(actions)
        Dim ctl As Control = Nothing
        Try
          If ctlKey.ToLower = "settings" AndAlso Not (user.IsAdmin Or user.IsSuperUser) Then Throw New UnauthorizedAccessException("Access denied")
          Dim src As Object = SqliteHelper.ExecuteScalar("SELECT ControlSrc FROM ModuleControls WHERE lower(ControlKey)=lower(@p0)", ctlKey)
          If src Is Nothing Then Throw New HttpException(404, "No module control " & ctlKey)
          ctl = LoadControl("~/" & CStr(src))
          ctl.ID = IO.Path.GetFileNameWithoutExtension(CStr(src))
          If TypeOf ctl Is PortalModuleBase Then CType(ctl, PortalModuleBase).ModuleConfiguration = info
          container.Controls.Add(ctl)
          If TypeOf ctl Is IActionable Then
            For Each action As Entities.Modules.Actions.ModuleAction In CType(ctl, IActionable).ModuleActions
              If action.Visible AndAlso (action.Secure < Security.SecurityAccessLevel.Admin OrElse user.IsSuperUser OrElse (action.Secure = Security.SecurityAccessLevel.Admin And user.IsAdmin)) Then
                actions.Controls.Add(New LiteralControl("<a class=""ModuleAction"" href=""" & HttpUtility.HtmlAttributeEncode(action.Url) & """>" & HttpUtility.HtmlEncode(action.Title) & "</a> "))
              End If
            Next
          End If
          If (user.IsAdmin Or user.IsSuperUser) AndAlso ctlKey = "" Then
            actions.Controls.Add(New LiteralControl("<a class=""ModuleAction"" href=""" & HttpUtility.HtmlAttributeEncode(NavigateURL(tabId, "Settings", "mid=" & info.ModuleID.ToString)) & """>Settings</a>"))
          End If
          If TypeOf ctl Is ModuleSettingsBase Then
            _settingsControl = CType(ctl, ModuleSettingsBase)
            Dim update As New LinkButton With {.ID = "cmdUpdate", .Text = "Update", .CssClass = "CommandButton"}
            AddHandler update.Click, AddressOf Update_Click
            container.Controls.Add(update)
            container.Controls.Add(New LiteralControl(" <a class=""CommandButton"" href=""" & HttpUtility.HtmlAttributeEncode(NavigateURL(tabId)) & """>Cancel</a>"))
          End If
        Catch ex As Exception
          Services.Exceptions.Exceptions.LogException(ex)
          If ctl IsNot Nothing Then container.Controls.Remove(ctl)
          container.Controls.Add(New LiteralControl("<div class=""NormalRed"">" & HttpUtility.HtmlEncode(ex.Message) & "</div>"))
        End Try
      Next
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
      MyBase.OnLoad(e)
      If _settingsControl IsNot Nothing Then _settingsControl.LoadSettings()
    End Sub

    Private Sub Update_Click(sender As Object, e As EventArgs)
      If Not IsValid Then Return
      _settingsControl.UpdateSettings()
      If Context.Items("ModuleLoadError") Is Nothing Then Response.Redirect(NavigateURL(PortalSettings.ActiveTabId), False)
    End Sub
  End Class

  ''' <summary>Signs in as a sample user named by ?user= (no password); ?user= empty signs out.</summary>
  Public Class SignInPage
    Inherits Page

    Protected Overrides Sub OnLoad(e As EventArgs)
      MyBase.OnLoad(e)
      If Request.QueryString("user") IsNot Nothing Then
        Response.Cookies.Add(New HttpCookie(UserController.CookieName, Request.QueryString("user")) With {.Path = "/"})
        Response.Redirect(If(Request.QueryString("returnurl"), NavigateURL(1)), False)
        Return
      End If
      Dim html As String = "<ul>"
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT Username, DisplayName FROM Users ORDER BY UserID").Rows
        html &= "<li><a href=""?user=" & HttpUtility.UrlEncode(CStr(row(0))) & """>" & HttpUtility.HtmlEncode(CStr(row(1))) & "</a></li>"
      Next
      Controls.Add(New LiteralControl("<html><body><h1>Sign in</h1>" & html & "<li><a href=""?user="">Sign out</a></li></ul></body></html>"))
    End Sub
  End Class
End Namespace
