Imports DotNetNuke.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

''' <summary>
''' Links from the module's root collection down to the entry, each to EntryId= on the tab.
''' </summary>
Public Class BreadCrumbs
    Inherits System.Web.UI.UserControl

    Private _portalId As Integer
    Private _tabId As Integer
    Private _rootId As Integer
    Private _entry As EntryInfo

    Public Property PortalId() As Integer
        Get
            Return _portalId
        End Get
        Set(ByVal Value As Integer)
            _portalId = Value
        End Set
    End Property

    Public Property TabId() As Integer
        Get
            Return _tabId
        End Get
        Set(ByVal Value As Integer)
            _tabId = Value
        End Set
    End Property

    Public Property RootId() As Integer
        Get
            Return _rootId
        End Get
        Set(ByVal Value As Integer)
            _rootId = Value
        End Set
    End Property

    Public Property Entry() As EntryInfo
        Get
            Return _entry
        End Get
        Set(ByVal Value As EntryInfo)
            _entry = Value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        ' With no Entry set, Render writes nothing at all, not even the empty BreadCrumbs div.
        If Entry Is Nothing Then Return
        Dim chain As New List(Of EntryInfo)
        Dim current As EntryInfo = Entry
        ' Walks up through the collections; the portal's root (0) ends the walk when RootId is not met.
        While current IsNot Nothing
            ' Inserting at the front keeps the list root-first: entry 12 in collection 5, which
            ' lies in RootId 3, gives the order 3, 5, 12.
            chain.Insert(0, current)
            ' If a parent lookup returns Nothing the loop also ends, and the trail then starts at
            ' the highest entry that was found.
            If current.EntryId = RootId OrElse current.EntryId <= 0 Then Exit While
            current = EntriesController.GetEntry(PortalId, current.CollectionId)
        End While
        Dim links As New List(Of String)
        For Each crumb As EntryInfo In chain
            ' The URL is attribute-encoded and the title HTML-encoded, so quotes or angle brackets
            ' in a title cannot break the markup.
            links.Add("<a href=""" & HttpUtility.HtmlAttributeEncode(NavigateURL(TabId, "", "EntryId=" & crumb.EntryId.ToString)) & """>" & HttpUtility.HtmlEncode(crumb.Title) & "</a>")
        Next
        ' The separator is written as an entity so that the page shows " > " between the links.
        writer.Write("<div class=""BreadCrumbs"">" & String.Join(" &gt; ", links) & "</div>")
    End Sub

End Class
