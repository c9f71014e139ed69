Imports ComponentArt.Web.UI
Imports DotNetNuke.Common
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.AccountConfig

''' <summary>
''' Builds the collection tree: the module's root collection and the categories root, and the
''' children of a node ("ent" or "cat" plus an id).
''' </summary>
Public Class DocViewController

    ''' <summary>The tree's root nodes: the module's root collection and the categories root.</summary>
    Public Function GetRootNode(ByVal PortalSettings As PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal Settings As Common.ModuleSettings, ByVal User As DotNetNuke.Entities.Users.UserInfo, ByVal IsInGodMode As Boolean) As List(Of TreeViewNode)
        Dim root As Entities.Entries.EntryInfo = Entities.Entries.EntriesController.GetEntry(PortalSettings.PortalId, Settings.RootId)
        Dim nodes As New List(Of TreeViewNode)
        If root IsNot Nothing Then nodes.Add(CreateNode("ent" & root.EntryId.ToString, root.Title, NavigateURL(TabId, "", "EntryId=" & root.EntryId.ToString), "DMXRootTreeNode"))
        nodes.Add(CreateNode("cat0", Localization.GetString("Categories", Globals.glbResourceFile), NavigateURL(TabId, "", "ViewType=Categories"), "DMXRootTreeNode"))
        For Each node As TreeViewNode In nodes
            node.Expanded = True
        Next
        Return nodes
    End Function

    ''' <summary>
    ''' Adds the children of NodeId to Tree, or to Node when Tree is Nothing: under "ent" what the
    ''' module's WhereClause lists in that collection, subcollections first; under "cat" the
    ''' subcategories and the entries in that category that the user may view. A document is a
    ''' leaf; other children on DestinationPath are filled at once, the rest load from
    ''' GetTreeviewContents.aspx.
    ''' </summary>
    Public Sub AddContentsToTreeNode(ByVal PortalSettings As PortalSettings, ByVal TabId As Integer, ByVal ModuleId As Integer, ByVal Settings As Common.ModuleSettings, ByVal User As DMXUser, ByVal IsInGodMode As Boolean, ByVal NodeId As String, ByVal Tree As TreeView, ByVal Node As TreeViewNode, ByVal DestinationPath As Hashtable)
        If Settings Is Nothing Then Settings = Common.ModuleSettings.GetModuleSettings(PortalSettings.PortalId, ModuleId)
        Dim id As Integer = Integer.Parse(NodeId.Substring(3))
        Dim children As New List(Of TreeViewNode)
        Dim documents As New HashSet(Of TreeViewNode)
        Dim entries As DataTable
        If NodeId.StartsWith("ent") Then
            entries = ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetEntriesByPortal(PortalSettings.PortalId, User.UserID, False, -1, False, True, True, False, False, False, Threading.Thread.CurrentThread.CurrentUICulture.Name, Settings.WhereClause & id.ToString, ""))
            entries.DefaultView.Sort = "IsCollection DESC, Title"
        Else
            Dim categories As DataTable = ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetCategoriesByPortal(PortalSettings.PortalId, Threading.Thread.CurrentThread.CurrentUICulture.Name))
            For Each row As DataRow In categories.Select("ParentId = " & id.ToString, "ViewOrder, CategoryName")
                children.Add(CreateNode("cat" & row("CategoryId").ToString, CStr(row("CategoryName")), NavigateURL(TabId, "", "ViewType=Categories", "CategoryId=" & row("CategoryId").ToString), "DMXTreeNode"))
            Next
            entries = ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetEntriesByCategory(PortalSettings.PortalId, id, User.UserID))
            entries.DefaultView.Sort = "Title"
        End If
        For Each row As DataRowView In entries.DefaultView
            Dim child As TreeViewNode = CreateNode("ent" & row("EntryId").ToString, CStr(row("Title")), NavigateURL(TabId, "", "EntryId=" & row("EntryId").ToString), "DMXTreeNode")
            child.ShowCheckBox = True
            If Not CBool(row("IsCollection")) Then documents.Add(child)
            children.Add(child)
        Next

        For Each child As TreeViewNode In children
            ' A document has no children to load.
            If Not documents.Contains(child) Then
                If DestinationPath IsNot Nothing AndAlso DestinationPath.ContainsKey(child.ID) Then
                    child.Expanded = True
                    AddContentsToTreeNode(PortalSettings, TabId, ModuleId, Settings, User, IsInGodMode, child.ID, Nothing, child, DestinationPath)
                Else
                    child.ContentCallbackUrl = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/GetTreeviewContents.aspx") & "?NodeId=" & child.ID & "&TabId=" & TabId.ToString & "&ModuleId=" & ModuleId.ToString
                End If
            End If
            If Tree Is Nothing Then
                Node.Nodes.Add(child)
            Else
                Tree.Nodes.Add(child)
            End If
        Next
    End Sub

    Private Function CreateNode(ByVal Id As String, ByVal Text As String, ByVal Url As String, ByVal CssClass As String) As TreeViewNode
        Dim tnode As New TreeViewNode
        tnode.ID = Id
        tnode.Value = Id.Substring(3)
        tnode.Text = Text
        tnode.NavigateUrl = Url
        tnode.CssClass = CssClass
        Return tnode
    End Function

End Class
