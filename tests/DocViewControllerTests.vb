Imports Xunit
Imports ComponentArt.Web.UI
Imports Welnovel.DNN.Modules.DMX.AccountConfig

''' <summary>DocViewController's tree: node chains, category nodes and permission filtering.</summary>
Public Class DocViewControllerTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance for each test, so each test gets its own database and entry tree,
  ''' released by Dispose.
  ''' </summary>
  Private ReadOnly db As New TestDatabase
  Private ReadOnly portal As DotNetNuke.Entities.Portals.PortalSettings = DotNetNuke.Entities.Portals.PortalSettings.GetPortalSettings(0)
  Private ReadOnly settings As New Common.ModuleSettings(0, 7)
  Private ReadOnly library, reports, archive, readme, secret As Integer

  Public Sub New()
    ' Library sits at the root and holds Reports, Readme and Secret; Archive sits inside Reports.
    library = db.AddEntry(0, "Library", "Collection")
    reports = db.AddEntry(library, "Reports", "Collection")
    archive = db.AddEntry(reports, "Archive", "Collection")
    readme = db.AddEntry(library, "Readme", "File.Text")
    secret = db.AddEntry(library, "Secret", "File.Text")
    ' Only Secret gets a permission row, and it carries 3. That is why user 3 sees Secret in the
    ' category test and the anonymous user -1 does not.
    db.Run("INSERT INTO DMX_Permissions VALUES (0, @p0, 3, 1, 0)", secret)
    ' Budgets (2) is listed under Finance (1) in the category test, and Readme and Secret are both
    ' filed under Finance.
    db.Run("INSERT INTO DMX_Categories VALUES (1, 0, 0, 'Finance', 0), (2, 0, 1, 'Budgets', 0)")
    db.Run("INSERT INTO DMX_EntryCategories VALUES (@p0, 1), (@p1, 1)", readme, secret)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  Private Function Children(nodeId As String, userId As Integer, path As Hashtable) As TreeView
    Dim tree As New TreeView
    ' Call New runs the method on a fresh controller. The method fills the passed tree, and path
    ' holds the node ids to expand.
    Call New DocViewController().AddContentsToTreeNode(portal, 1, 7, settings, New DMXUser With {.UserID = userId}, False, nodeId, tree, Nothing, path)
    Return tree
  End Function

  <Fact>
  Public Sub RootNodesAreTheModuleRootAndTheCategories()
    settings.RootId = library
    Dim roots As List(Of TreeViewNode) = New DocViewController().GetRootNode(portal, 1, 7, settings, Nothing, False)
    Assert.Equal({"ent" & library, "cat0"}, roots.Select(Function(n) n.ID))
  End Sub

  <Fact>
  Public Sub CollectionsOnThePathAreFilledTheOthersLoadLaterDocumentsAreLeaves()
    ' The chain marks the collections that lead to Archive for expansion. Adding Readme checks
    ' that a document on the path still stays an unexpanded leaf.
    Dim path As Hashtable = Entities.Entries.EntryUtils.GetCollectionNodeChain(0, archive)
    path("ent" & readme) = readme
    Dim tree As TreeView = Children("ent" & library, -1, path)
    Dim node As TreeViewNode = tree.Nodes(0)
    Assert.Equal(("ent" & reports, True, ""), (node.ID, node.Expanded, node.ContentCallbackUrl))
    Assert.Equal("ent" & archive, node.Nodes.Single().ID)
    Dim document As TreeViewNode = tree.Nodes(1)
    Assert.Equal(("ent" & readme, True, False, ""), (document.ID, document.ShowCheckBox, document.Expanded, document.ContentCallbackUrl))
    ' Off the path, Reports is left empty and gets a callback URL that loads its children by node,
    ' tab and module.
    Dim unexpanded As TreeViewNode = Children("ent" & library, -1, Nothing).Nodes(0)
    Assert.Equal(0, unexpanded.Nodes.Count)
    Assert.EndsWith("GetTreeviewContents.aspx?NodeId=ent" & reports & "&TabId=1&ModuleId=7", unexpanded.ContentCallbackUrl)
  End Sub

  <Fact>
  Public Sub CategoryNodesListSubcategoriesAndEntriesTheUserMayView()
    Assert.Equal({"cat2", "ent" & readme}, Children("cat1", -1, Nothing).Nodes.Select(Function(n) n.ID))
    Assert.Equal({"cat2", "ent" & readme, "ent" & secret}, Children("cat1", 3, Nothing).Nodes.Select(Function(n) n.ID))
  End Sub
End Class
