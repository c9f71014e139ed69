' Answers a request for the child nodes of one tree node with XML. Page_Load reads NodeId, TabId
' and ModuleId from the query string and stops at the first one that is missing. For a node id
' starting with "ent" or "cat", DocViewController.AddContentsToTreeNode fills a new ComponentArt
' TreeView, passing the god-mode flag taken from CurrentUser. The tree's XML is then written
' straight to the response.
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Modules
Imports DotNetNuke.UI.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities.Users


Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.AccountConfig
Imports Welnovel.DNN.Modules.DMX.Security
Imports System.Web.UI.WebControls
Imports Welnovel.DNN.Modules.DMX.Utils
Imports Welnovel.DNN.Modules.DMX.Common
Imports System.Web.UI
Imports ComponentArt.Web.UI

Public Class GetTreeviewContents
    Inherits Welnovel.DNN.Modules.DMX.UI.PageBase

    Protected WithEvents rpProducts As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents rpTasks As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents rpInvoice As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents rpAccount As Global.System.Web.UI.WebControls.Repeater

    Private designerPlaceholderDeclaration As System.Object

    Private _nodeId As String
    Private _tabId As Integer
    Private _moduleId As Integer
    Private _currentUser As DMXUser

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

#Region "Page event handlers"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
        PageInit()
    End Sub
    Private Sub PageInit()
    End Sub
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Set before any early return, so a request missing a parameter still gets an XML content
        ' type, with an empty body.
        System.Web.HttpContext.Current.Response.ContentType = "text/xml"

        ' Parameters are checked in order, and the first missing one ends the handler with nothing
        ' written; Integer.Parse below throws on a TabId or ModuleId that is not an integer.
        If Request.QueryString("NodeId") Is Nothing Then Return
        _nodeId = Request.QueryString("NodeId")

        If Request.QueryString("TabId") Is Nothing Then Return
        _tabId = Integer.Parse(Request.QueryString("TabId"))

        If Request.QueryString("ModuleId") Is Nothing Then Return
        _moduleId = Integer.Parse(Request.QueryString("ModuleId"))

        If Not Page.IsPostBack Then
            Me.DataBind()
        End If

        ' Reading CurrentUser here loads and caches the DMX user on first use.
        Dim isInGodMode As Boolean = CurrentUser.IsInGodMode
        Dim tv As New ComponentArt.Web.UI.TreeView()
        ' Both prefixes lead to the same call; with any other prefix tv stays empty, and the XML
        ' of an empty tree is still written.
        If _nodeId.StartsWith("ent") Then
            Dim ctl As New DocViewController
            ctl.AddContentsToTreeNode(Me.PortalSettings, _tabId, _moduleId, Nothing, Me.User, isInGodMode, _nodeId, tv, Nothing, Nothing)
        ElseIf _nodeId.StartsWith("cat") Then
            Dim ctl As New DocViewController
            ctl.AddContentsToTreeNode(Me.PortalSettings, _tabId, _moduleId, Nothing, Me.User, isInGodMode, _nodeId, tv, Nothing, Nothing)
        End If
        Response.Write(tv.GetXml)

    End Sub
#End Region 'Page event handlers

    Public Property CurrentUser() As DMXUser
        Get
            ' Loaded once per page instance and cached in _currentUser; the setter can replace it.
            If _currentUser Is Nothing Then
                _currentUser = DMXUser.GetCurrentUser
            End If
            Return _currentUser
        End Get
        Set(ByVal value As DMXUser)
            _currentUser = value
        End Set
    End Property

End Class
