' Stand-in for the DMX repository's entries: rows of DMX_Entries in the site's SQLite database.
' Entry 0 of a portal is its virtual root collection. CanView/CanEdit come from the grant rows
' (DMX_Permissions) for the user or for everyone (-1) on the entry or its nearest ancestor that
' has rows; a super user (God mode) may view and edit every entry.
Imports DotNetNuke.Data
Imports System.Net.Mail

Namespace Welnovel.DNN.Modules.DMX.Entities.Entries
  Public Class EntryInfo
    Public Property EntryId As Integer = -1
    Public Property PortalId As Integer
    Public Property CollectionId As Integer
    Public Property Title As String = ""
    Public Property EntryType As String = ""
    Public Property OriginalFileName As String = ""
    Public Property StoredFileName As String = ""
    Public Property FileSize As Long
    Public Property Version As Integer = 1
    Public Property Created As Date = Now
    Public Property Deleted As Boolean
    Public Property Hidden As Boolean
    Public Property Remarks As String = ""
    Public Property OwnerId As Integer = -1

    Public ReadOnly Property IsCollection As Boolean
      Get
        Return EntryType.StartsWith("Collection")
      End Get
    End Property

    Friend Shared Function FromRow(row As DataRow) As EntryInfo
      Return New EntryInfo With {.EntryId = CInt(row("EntryId")), .PortalId = CInt(row("PortalId")), .CollectionId = CInt(row("CollectionId")), .Title = CStr(row("Title")), .EntryType = CStr(row("EntryType")),
        .OriginalFileName = CStr(row("OriginalFileName")), .StoredFileName = CStr(row("StoredFileName")), .FileSize = CLng(row("FileSize")), .Version = CInt(row("Version")), .Created = CDate(row("Created")),
        .Deleted = CBool(row("Deleted")), .Hidden = CBool(row("Hidden")), .Remarks = CStr(row("Remarks")), .OwnerId = CInt(row("OwnerId"))}
    End Function

    Public Function CanView(UserId As Integer) As Boolean
      Return Granted(UserId, "CanView")
    End Function

    Public Function CanEdit(UserId As Integer) As Boolean
      Return Granted(UserId, "CanEdit")
    End Function

    Private Function Granted(userId As Integer, permission As String) As Boolean
      If AccountConfig.DMXUser.IsSuperUser(userId) Then Return True
      Dim id As Integer = EntryId
      While id >= 0
        Dim grants As DataTable = SqliteHelper.ExecuteTable("SELECT UserId, " & permission & " FROM DMX_Permissions WHERE PortalId=@p0 AND EntryId=@p1", PortalId, id)
        If grants.Rows.Count > 0 Then Return grants.Select("(UserId=-1 OR UserId=" & userId.ToString & ") AND " & permission & "=true").Length > 0
        If id = 0 Then Exit While
        Dim parent As Object = SqliteHelper.ExecuteScalar("SELECT CollectionId FROM DMX_Entries WHERE EntryId=@p0", id)
        id = If(parent Is Nothing, -1, CInt(parent))
      End While
      Return False
    End Function
  End Class

  Public Class EntriesController
    Friend Const Columns As String = "e.EntryId, e.PortalId, e.CollectionId, e.Title, e.EntryType, e.OriginalFileName, e.StoredFileName, e.FileSize, e.Version, e.Created, e.Deleted, e.Hidden, e.Remarks, e.OwnerId"

    Public Shared Function GetRootEntry(PortalId As Integer) As EntryInfo
      Return New EntryInfo With {.EntryId = 0, .PortalId = PortalId, .CollectionId = -1, .EntryType = "Collection", .Title = DotNetNuke.Entities.Portals.PortalSettings.GetPortalSettings(PortalId).PortalName}
    End Function

    Public Shared Function GetEntry(PortalId As Integer, EntryId As Integer) As EntryInfo
      If EntryId = 0 Then Return GetRootEntry(PortalId)
      Dim rows As DataTable = SqliteHelper.ExecuteTable("SELECT " & Columns & " FROM DMX_Entries e WHERE e.PortalId=@p0 AND e.EntryId=@p1", PortalId, EntryId)
      Return If(rows.Rows.Count = 0, Nothing, EntryInfo.FromRow(rows.Rows(0)))
    End Function

    Public Shared Function GetEntry(PortalId As Integer, EntryId As Integer, Locale As String, IncludeDeleted As Boolean, IncludeHidden As Boolean) As EntryInfo
      Return GetEntry(PortalId, EntryId)
    End Function

    ''' <summary>The entries in a collection that the user may view.</summary>
    Public Shared Function GetCollectionContents(PortalId As Integer, CollectionId As Integer, UserId As Integer, IncludeDeleted As Boolean, Locale As String, CollectionsOnly As Boolean, FilesOnly As Boolean, Recursive As Boolean, IncludeHidden As Boolean) As List(Of EntryInfo)
      Dim contents As New List(Of EntryInfo)
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT " & Columns & " FROM DMX_Entries e WHERE e.PortalId=@p0 AND e.CollectionId=@p1 AND (@p2 OR e.Deleted=0) AND (@p3 OR e.Hidden=0)", PortalId, CollectionId, IncludeDeleted, IncludeHidden).Rows
        Dim entry As EntryInfo = EntryInfo.FromRow(row)
        If entry.CanView(UserId) Then contents.Add(entry)
      Next
      Return contents
    End Function

    Public Shared Function AddEntry(objEntry As EntryInfo) As Integer
      With objEntry
        SqliteHelper.ExecuteNonQuery("INSERT INTO DMX_Entries (PortalId, CollectionId, Title, EntryType, OriginalFileName, StoredFileName, FileSize, Version, Created, Deleted, Hidden, Remarks, OwnerId) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12)",
          .PortalId, .CollectionId, .Title, .EntryType, .OriginalFileName, .StoredFileName, .FileSize, .Version, .Created, .Deleted, .Hidden, .Remarks, .OwnerId)
      End With
      Return CInt(SqliteHelper.ExecuteScalar("SELECT MAX(EntryId) FROM DMX_Entries"))
    End Function

    Public Shared Sub DeleteEntry(objEntry As EntryInfo)
      SqliteHelper.ExecuteNonQuery("DELETE FROM DMX_Entries WHERE EntryId=@p0", objEntry.EntryId)
    End Sub
  End Class

  Public Class EntryUtils
    ''' <summary>The ids "ent&lt;id&gt;" of the collections from the portal's root down to the entry.</summary>
    Public Shared Function GetCollectionNodeChain(PortalId As Integer, EntryId As Integer) As Hashtable
      Dim chain As New Hashtable
      Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, EntryId)
      While entry IsNot Nothing
        chain("ent" & entry.EntryId.ToString) = entry.EntryId
        entry = If(entry.EntryId = 0, Nothing, EntriesController.GetEntry(PortalId, entry.CollectionId))
      End While
      Return chain
    End Function

    ''' <summary>
    ''' Mails the documents listed in Nodes ("ent5;ent9", other ids skipped) that the recipient may
    ''' view, with their download links; a listed collection gives the documents in it. Returns ""
    ''' when sent.
    ''' </summary>
    Public Shared Function MailEntries(PortalId As Integer, Nodes As String, Sender As DotNetNuke.Entities.Users.UserInfo, Recipient As DotNetNuke.Entities.Users.UserInfo) As String
      If Recipient.Email = "" Then Return "No e-mail address to send to."
      Dim request As HttpRequest = HttpContext.Current.Request
      Dim body As New Text.StringBuilder
      For Each node As String In Nodes.Split(";"c, ","c, "|"c)
        Dim id As Integer
        If Not node.Trim.StartsWith("ent") OrElse Not Integer.TryParse(node.Trim.Substring(3), id) Then Continue For
        Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, id)
        If entry Is Nothing OrElse Not entry.CanView(Recipient.UserID) Then Continue For
        Dim documents As New List(Of EntryInfo) From {entry}
        If entry.IsCollection Then documents = EntriesController.GetCollectionContents(PortalId, id, Recipient.UserID, False, "", False, False, False, False).FindAll(Function(e) Not e.IsCollection)
        For Each document As EntryInfo In documents
          body.AppendLine(document.Title & ": " & request.Url.GetLeftPart(UriPartial.Authority) & DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download") & "?PortalId=" & PortalId.ToString & "&EntryId=" & document.EntryId.ToString)
        Next
      Next
      If body.Length = 0 Then Return "No entries to send."
      Using message As New MailMessage(If(Sender.Email = "", Recipient.Email, Sender.Email), Recipient.Email, "Documents", body.ToString)
        Using client As New SmtpClient()
          ' Mono's SmtpClient does not read the pickup folder from web.config itself.
          Dim smtp As Net.Configuration.SmtpSection = CType(System.Configuration.ConfigurationManager.GetSection("system.net/mailSettings/smtp"), Net.Configuration.SmtpSection)
          If smtp IsNot Nothing AndAlso smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory Then
            client.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
            client.PickupDirectoryLocation = smtp.SpecifiedPickupDirectory.PickupDirectoryLocation
          End If
          client.Send(message)
        End Using
      End Using
      Return ""
    End Function
  End Class
End Namespace
