' Renders a document browser: a tree of collections or categories beside a details pane that shows
' the selected entry's header and a viewer chosen by the entry's type. On the first request
' Page_Load builds the tree and, when an entry is requested, fills the details pane. After that
' the client script talks to the page through callbacks that rebuild the tree around a node,
' render an entry's details, or run commands such as mailing entries. The hidden field hidStuff
' carries pipe-separated state between requests, and its seventh field names the tree node that
' initTreeView selects.
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.UI
Imports ComponentArt.Web.UI
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.Framework

Public Class ViewCollection
    Inherits ModuleBase

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        ' Registered in Init, ahead of the early exit Page_Load makes for callbacks, so the
        ' include is added on every request.
        Page.ClientScript.RegisterClientScriptInclude("dmx_viewcollection",
                                                      ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/js/ViewCollection.js"))
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' During a details or command callback only the callback handler has to run, so the tree,
        ' the hidden state and the details pane are not built.
        If DetailsCallBack.IsCallback Or CommandCallBack.IsCallback Then Exit Sub

        If Not ClientAPI.ClientAPIDisabled() Then
            ClientAPI.RegisterClientReference(Page, ClientAPI.ClientNamespaceReferences.dnn)
            ' The body onload call is registered only when the DNN client API is enabled.
            DNNClientAPI.AddBodyOnloadEventHandler(Page, "loadEvent();")
        End If

        ' css
        UI.Utilities.AddModuleCss(Page)

        ' Six numeric fields, each followed by a pipe; the branches below append a seventh field
        ' (the node to select) and an eighth. Example: a non-collection entry 42 in collection 7
        ' gives "192|589|439|350|439|234|ent7|42", whose seventh part after Split is "ent7".
        Dim persisted As String = "192|589|439|350|439|234|"
        Dim expandeds() As String = Nothing
        If Query.EntryId < 1 Then
            ReDim expandeds(0)
            expandeds(0) = "ent" & Settings.RootId.ToString
            ' With no requested entry the seventh and eighth fields stay empty, so initTreeView
            ' derives the selection from the query instead.
            persisted &= "|"
        Else
            If Query.RequestedEntry.EntryType.StartsWith("Collection") Then
                ReDim expandeds(0)
                expandeds(0) = "ent" & Query.RequestedEntry.EntryId.ToString
                ' A collection names itself as the node to select and leaves the eighth field
                ' empty.
                persisted &= expandeds(0) & "|"
            Else
                ReDim expandeds(1)
                expandeds(0) = "ent" & Query.RequestedEntry.CollectionId.ToString
                expandeds(1) = "ent" & Query.RequestedEntry.EntryId.ToString
                ' The eighth field holds the bare entry id, without the ent prefix.
                persisted &= expandeds(0) & "|" & Query.RequestedEntry.EntryId.ToString
            End If
        End If
        ' Written only on the first request; on postbacks the field keeps whatever the client
        ' stored, so the selection survives round trips.
        If Not IsPostBack Then hidStuff.Text = persisted

        ' Load tree view
        If Query.EntryId < 1 Then
            initTreeView()
        Else
            ' Without view rights the method stops here, leaving the tree unbuilt, the details
            ' pane empty and the loading templates unset.
            If Not Query.RequestedEntry.CanView(UserId) Then Exit Sub
            ' The requested entry's own node id is passed as the selection, whether or not it is a
            ' collection.
            initTreeView("ent" & Query.RequestedEntry.EntryId.ToString)
            ' Display requested entry header
            Dim ctlHeaderPath As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/Header.ascx")
            Dim ctlHeader As ViewerBase = LoadControl(ctlHeaderPath)
            ctlHeader.RequestedEntry = Query.RequestedEntry
            ctlHeader.ModuleConfiguration = ModuleConfiguration
            ctlHeader.CacheTime = Settings.CacheTime
            ' CreateChildControls is called explicitly so the control builds its children from the
            ' properties just set before it is added to the placeholder.
            ctlHeader.CreateChildControls()
            plhDetailsContents.Controls.Add(ctlHeader)
            ' Display requested entry contents
            Dim ctlPath As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/" & Query.RequestedEntry.EntryType & ".ascx")
            ' The viewer is picked by entry type; for example, a type of Collection loads
            ' Viewers/Collection.ascx, and a type with no matching file falls back to
            ' File.Unknown.ascx.
            If Not File.Exists(Server.MapPath(ctlPath)) Then ctlPath = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/File.Unknown.ascx")
            Dim ctl As ViewerBase = LoadControl(ctlPath)
            With ctl
                .RequestedEntry = Query.RequestedEntry
                .ModuleConfiguration = ModuleConfiguration
                .CacheTime = Settings.CacheTime
                ' The resource file lies in the viewer's local resource directory and is named
                ' after the control without its .ascx extension, so File.Unknown.ascx gives
                ' File.Unknown.
                .LocalResourceFile =
                 .TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & Path.GetFileNameWithoutExtension(ctlPath)
                .CreateChildControls()
            End With
            plhDetailsContents.Controls.Add(ctl)
        End If

        ' Set loading images
        DetailsCallBack.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)
        CommandWithFeedbackCallback.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tree with the path to the node id in the parameter, selects that node,
    ''' and renders the full tree as the callback result.
    ''' </summary>
    Private Sub TreeviewCallBack_Callback(sender As Object, e As CallBackEventArgs) Handles TreeviewCallBack.Callback
        Dim parentId As String = e.Parameter
        initTreeView(parentId)
        TreeView1.RenderControl(e.Output)
    End Sub

    ''' <summary>
    ''' Renders the header and the viewer straight into the callback output instead of into a
    ''' placeholder, in the same order Page_Load uses for the details pane.
    ''' </summary>
    Public Sub DetailsCallBack_Callback(sender As Object, e As CallBackEventArgs)
        Try
            ' The parameter is a node id; Mid from position 4 drops the three-letter prefix, so
            ' "ent42" gives 42. A non-numeric remainder throws and is reported by the Catch.
            Dim entryId As Integer = CInt(Mid(e.Parameter, 4))
            Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, entryId, "", True, True)
            ' When access is denied, only the localized NoAccess text is written.
            If Not entry.CanView(UserId) Then
                e.Output.Write(Localization.GetString("NoAccess", Globals.glbResourceFile))
                Exit Sub
            End If
            ' Display requested entry header
            Dim ctlHeaderPath As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/Header.ascx")
            Dim ctlHeader As ViewerBase = LoadControl(ctlHeaderPath)
            ctlHeader.RequestedEntry = entry
            ctlHeader.ModuleConfiguration = ModuleConfiguration
            ctlHeader.CacheTime = Settings.CacheTime
            ctlHeader.CreateChildControls()
            ctlHeader.RenderControl(e.Output)

            Dim ctlPath As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/" & entry.EntryType & ".ascx")
            If Not File.Exists(Server.MapPath(ctlPath)) Then ctlPath = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/File.Unknown.ascx")
            Dim ctl As ViewerBase = LoadControl(ctlPath)
            With ctl
                .RequestedEntry = entry
                .ModuleConfiguration = ModuleConfiguration
                .CacheTime = Settings.CacheTime
                .LocalResourceFile =
                    .TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & Path.GetFileNameWithoutExtension(ctlPath)
                .CreateChildControls()
            End With
            ctl.RenderControl(e.Output)
        Catch ex As Exception
            ' The message is HTML-encoded because the literal writes its text unchanged into the
            ' callback output.
            Dim lit As New LiteralControl(Server.HtmlEncode(ex.Message))
            lit.RenderControl(e.Output)
            Exceptions.LogException(ex)
        End Try
    End Sub

    Private Sub CommandCallBack_Callback(sender As Object, e As CallBackEventArgs) Handles CommandCallBack.Callback
        Dim cmd As String = e.Parameter   ' Get the command
        Dim id As String = e.Parameters(1)
        Select Case cmd.ToLower
            Case "bla"
        End Select
    End Sub

    Private Sub CommandWithFeedbackCallback_Callback(sender As Object, e As CallBackEventArgs) Handles CommandWithFeedbackCallback.Callback
        Dim cmd As String = e.Parameter   ' Get the command
        Dim arg As String = e.Parameters(1)
        ' Commands are matched case-insensitively; an unrecognized command writes nothing.
        Select Case cmd.ToLower
            Case "mailme"
                Try
                    ' An empty result means the mail was sent; any other string is shown to the
                    ' user as it stands.
                    Dim result As String = EntryUtils.MailEntries(PortalId, arg, UserInfo, UserInfo)
                    Dim p As New HtmlControls.HtmlGenericControl("p")
                    If result = "" Then
                        p.InnerText = String.Format(Localization.GetString("MailMeSent", LocalResourceFile), UserInfo.Email)
                    Else
                        p.InnerText = result
                    End If
                    p.RenderControl(e.Output)
                Catch ex As Exception
                    Dim emsg As New HtmlControls.HtmlGenericControl("p")
                    ' InnerText is HTML-encoded on render, so decoding the formatted text first
                    ' keeps entities in the localized string from being encoded twice.
                    emsg.InnerText = Server.HtmlDecode(String.Format(Localization.GetString("Error", LocalResourceFile), ex.Message))
                    emsg.RenderControl(e.Output)
                    Exceptions.LogException(ex)
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Initialise tree view loading path to selected item.
    ''' </summary>
    ''' <remarks>The selected item is read from the 7th item of the persisted state in the hidden field.</remarks>
    Private Sub initTreeView()
        ' Text without a pipe, or with fewer than seven fields, leaves the selection empty, and
        ' the overload then derives it from the query.
        Dim stuff As String = hidStuff.Text
        Dim selectedId As String = ""
        If stuff.Contains("|") Then
            Dim params() As String = stuff.Split("|"c)
            If params.Length > 6 Then selectedId = params(6)
        End If
        initTreeView(selectedId)
    End Sub

    ''' <summary>
    ''' Initialise tree view loading path to selected item.
    ''' </summary>
    ''' <param name="selectedId">The id of the item in treeview that is to be selected. If an empty string,
    ''' the selected item is determined from the requested entry or category.</param>
    Private Sub initTreeView(ByVal selectedId As String)
        Dim destinationPath As Hashtable = Nothing
        ' Only an empty selection is derived from the query. In collection or tag views a
        ' non-collection entry selects its parent collection and a collection selects itself; in
        ' category views the category is selected.
        If selectedId = "" Then
            Select Case Query.ViewType
                Case ViewType.Collections, ViewType.Tags
                    If Query.EntryId > 0 Then
                        If Not Query.RequestedEntry.IsCollection Then
                            selectedId = "ent" & Query.RequestedEntry.CollectionId.ToString
                        Else
                            selectedId = "ent" & Query.EntryId.ToString
                        End If
                    End If
                Case ViewType.Categories
                    If Query.CategoryId > 0 Then selectedId = "cat" & Query.CategoryId.ToString
            End Select
        End If
        ' The prefix picks where the node chain comes from, and the rest must parse as an integer
        ' or Integer.Parse throws. An id with neither prefix leaves destinationPath as Nothing.
        If selectedId.StartsWith("ent") Then
            destinationPath = EntryUtils.GetCollectionNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
        ElseIf selectedId.StartsWith("cat") Then
            destinationPath = CategoryUtils.GetCategoryNodeChain(PortalId, Integer.Parse(Mid(selectedId, 4)))
        End If

        ' Clearing first lets each tree callback rebuild the tree from scratch.
        TreeView1.Nodes.Clear()

        Dim dvc As New DocViewController
        ' Each root node from the controller is added and then filled, and the same
        ' destinationPath is passed to the fill call for every root.
        For Each tvRootNode As TreeViewNode In dvc.GetRootNode(PortalSettings, TabId, ModuleId, Settings, UserInfo, User.IsInGodMode)
            TreeView1.Nodes.Add(tvRootNode)
            dvc.AddContentsToTreeNode(PortalSettings, TabId, ModuleId, Settings, User, User.IsInGodMode, tvRootNode.ID, Nothing, tvRootNode, destinationPath)
        Next
        ' Selection runs after all roots are filled, so FindNodeById searches the nodes loaded on
        ' the path.
        If selectedId <> "" Then TreeView1.SelectedNode = TreeView1.FindNodeById(selectedId)
    End Sub

End Class
