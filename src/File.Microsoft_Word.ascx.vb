' Shows a Word document as HTML through a stored child entry: the child is found by portal, entry,
' version and an alias-based key, is created by the Word parser if missing, and its text is then
' script-filtered and added to the placeholder.
Imports System
Imports System.IO
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Navigation
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports System.Web.UI

Public Class File_Microsoft_Word
    Inherits ViewerBase

    Public Overrides Sub LoadControls()
        ' The key joins the portal's HTTP alias and the bracketed entry id, so alias "portal" with
        ' entry 42 gives "portal[42]".
        Dim strAbsoluteUri As String = PortalSettings.PortalAlias.HTTPAlias & "[" & RequestedEntry.EntryId.ToString & "]"
        Dim objEntry As EntryInfo = Nothing

        'first search for the DocView version
        Dim intChildId As Integer = Globals.GetChildId(PortalId, RequestedEntry.EntryId, RequestedEntry.Version, strAbsoluteUri, UserId)
        ' A value of -1 means this version has no child yet; the parser then builds one from the
        ' stored file and the entry, and its EntryId becomes the child id.
        If intChildId = -1 Then
            'if not found, create it now
            Dim objParser As New WordParser(PortalId, StorageProvider.Instance(PortalId).RetrieveFile(RequestedEntry), PortalSettings.HomeDirectoryMapPath, EntriesController.GetEntry(PortalId, RequestedEntry.EntryId), strAbsoluteUri, False)
            intChildId = objParser.EntryId
        End If

        If intChildId > 0 Then
            objEntry = EntriesController.GetEntry(PortalId, intChildId)
            Using stmContents As New StreamReader(StorageProvider.Instance(PortalId).RetrieveFile(objEntry))
                Dim strDocument As String = stmContents.ReadToEnd
                strDocument = New PortalSecurity().InputFilter(strDocument, PortalSecurity.FilterFlag.NoScripting)
                plhContents.Controls.Add(New LiteralControl(strDocument))
            End Using
        End If
    End Sub

End Class
