' Shows the portal's categories for the current culture as a tree with a checkbox on every node,
' and keeps the checked set as a string of ids between semicolons, such as ";3;7;".
' CreateChildControls builds the tree from the data provider. SelectedCategories rebuilds the
' string from the posted checkbox fields, and PreRender checks and reveals the nodes the string
' names. The string travels in view state, and LoadViewState builds the tree straight after
' restoring it.
Imports DotNetNuke.Common.Globals
Imports DotNetNuke.Common

Public Class CategoriesSelect
    Inherits UI.ControlBase

    Protected WithEvents ctlCategories As ComponentArt.Web.UI.TreeView

    ''' <summary>
    ''' Ids wrapped in semicolons, as ";3;7;", or empty. Matching looks for ";id;", so a value set
    ''' as "3;7" matches nothing.
    ''' </summary>
    Dim _selectedCategories As String = ""

    Protected Overloads Overrides Sub CreateChildControls()

        Dim categoryList As DataTable = ConvertDataReaderToDataTable(Data.DataProvider.Instance.GetCategoriesByPortal(PortalId, System.Threading.Thread.CurrentThread.CurrentCulture.Name))
        categoryList.PrimaryKey = New DataColumn() {categoryList.Columns("id")}

        ' Top-level categories are the rows with ParentId 0, ordered by ViewOrder and then by
        ' name. Deeper levels sort by ViewOrder only.
        Dim view As New DataView(categoryList, "ParentId = 0", "ViewOrder, CategoryName", DataViewRowState.CurrentRows)
        For Each row As DataRowView In view
            Dim node As ComponentArt.Web.UI.TreeViewNode = CreateNode(CInt(row("CategoryId")), row("CategoryName").ToString, "category-png", "DMXRootTreeNode")
            node.ID = "Cat" & CStr(row("CategoryId")).Trim
            ctlCategories.Nodes.Add(node)
            PopulateSubTree(categoryList, CInt(row("CategoryId")), node)

        Next
    End Sub

    Public Overloads Overrides Sub DataBind()

        Me.EnsureChildControls()

    End Sub
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ' Bind the tree to the data
        For Each Basenode As ComponentArt.Web.UI.TreeViewNode In ctlCategories.Nodes
            DataBindRecursive(Basenode)
        Next

    End Sub

    Private Sub PopulateSubTree(ByRef categoryList As DataTable, ByVal ParentId As Integer, ByVal node As ComponentArt.Web.UI.TreeViewNode)
        Dim view As New DataView(categoryList, "ParentId = " & ParentId.ToString, "ViewOrder", DataViewRowState.CurrentRows)
        For Each row As DataRowView In view
            Dim tnode As ComponentArt.Web.UI.TreeViewNode = CreateNode(CInt(row("CategoryId")), row("CategoryName").ToString, "category-png", "DMXTreeNode")
            tnode.ID = "Cat" & CStr(row("CategoryId")).Trim
            node.Nodes.Add(tnode)
            PopulateSubTree(categoryList, CInt(row("CategoryId")), tnode)
            ' Every non-root node is expanded. A root node opens only when DataBindRecursive finds
            ' one of its direct children checked.
            tnode.Expanded = True
        Next

    End Sub

    Private Function CreateNode(ByVal Id As Integer, ByVal Text As String, ByVal IconUrl As String, ByVal CssClass As String) As ComponentArt.Web.UI.TreeViewNode
        Dim tnode As ComponentArt.Web.UI.TreeViewNode = New ComponentArt.Web.UI.TreeViewNode
        tnode.Value = Id.ToString
        tnode.Text = Text
        tnode.CssClass = CssClass
        tnode.ShowCheckBox = True
        Return tnode
    End Function

    Private Sub UpdateNodeRecursive(ByVal Basenode As ComponentArt.Web.UI.TreeViewNode)

        ' A node counts as checked when the request carries a field named "checker_p_Cat" plus its
        ' id. The ";id;" test stops an id that appears twice in the tree from being added twice.
        If _selectedCategories.IndexOf(";" & Basenode.Value & ";") = -1 AndAlso Request.Params("checker_p_Cat" + Basenode.Value) IsNot Nothing Then
            _selectedCategories &= Basenode.Value & ";"
        End If

        'recursively bind child nodes
        For Each node As ComponentArt.Web.UI.TreeViewNode In Basenode.Nodes
            UpdateNodeRecursive(node)
        Next

    End Sub

    Private Sub DataBindRecursive(ByVal Basenode As ComponentArt.Web.UI.TreeViewNode)

        ' With ";3;7;", node 3 is checked and its parent expanded. Node 13 is not checked, because
        ' ";13;" does not occur in the string.
        If _selectedCategories.IndexOf(";" & Basenode.Value & ";") > -1 Then
            Basenode.Checked = True
            If Basenode.ParentNode IsNot Nothing Then
                Basenode.ParentNode.Expanded = True
            End If
        Else
            Basenode.Checked = False
        End If

        'recursively bind child nodes
        For Each node As ComponentArt.Web.UI.TreeViewNode In Basenode.Nodes
            DataBindRecursive(node)
        Next

    End Sub

    Protected Overloads Overrides Sub LoadViewState(ByVal savedState As Object)
        If savedState IsNot Nothing Then
            Dim state As Object() = savedState

            If state(0) IsNot Nothing Then
                MyBase.LoadViewState(state(0))
            End If

            If state(1) IsNot Nothing Then
                _selectedCategories = state(1)
            End If

        End If
        ' The tree is built right after the selection string is restored, so PreRender and
        ' SelectedCategories have nodes to walk on a postback.
        Me.EnsureChildControls()
    End Sub

    Protected Overloads Overrides Function SaveViewState() As Object
        Return New Object() {MyBase.SaveViewState(), _selectedCategories}
    End Function

    Public Property SelectedCategories() As String
        Get
            ' Reading the property discards the stored value and rebuilds it from the posted form.
            ' For example, ids 3 and 7 checked give ";", then ";3;", then ";3;7;". The result is
            ' also what view state and PreRender use afterwards.
            _selectedCategories = ";"
            For Each Basenode As ComponentArt.Web.UI.TreeViewNode In ctlCategories.Nodes
                UpdateNodeRecursive(Basenode)
            Next
            ' With nothing checked, the lone ";" becomes "", so callers get an empty string rather
            ' than a bare separator.
            If _selectedCategories = ";" Then
                _selectedCategories = ""
            End If
            Return _selectedCategories
        End Get
        Set(ByVal Value As String)
            _selectedCategories = Value
        End Set
    End Property

End Class
