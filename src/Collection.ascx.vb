' Lists the entries inside the requested collection: rows fetched for the portal, user and locale
' are turned into a table, sorted and bound to the repeater, with caching off for this viewer.
Option Strict On
Option Explicit On 

Imports System
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Data
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Services.Navigation
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Entities.Portals
Imports DotNetNuke.Common.Utilities
Imports System.Web
Imports System.Web.UI
Imports System.Data
Imports DotNetNuke.Common

Public Class Collection
    Inherits ViewerBase
    Public Sub New()
        Me.Cacheable = False
    End Sub

    Public Overrides Sub LoadControls()
        ' The filter is Settings.WhereClause followed by the entry id as text, so for id 42 the
        ' clause ends in "42".
        Dim dtContents As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(DataProvider.Instance().GetEntriesByPortal(Portal.PortalID, User.UserID, False, -1, False, True, True, False, False, False, Locale, Settings.WhereClause & EntryId.ToString, ""))
        Dim dvContents As New DataView(dtContents)
        ' Descending IsCollection puts sub-collections ahead of other entries, and each group is
        ' then ordered by title.
        dvContents.Sort = "IsCollection DESC, Title"
        rpContents.DataSource = dvContents
        rpContents.DataBind()
    End Sub

End Class
