' Stand-in for the DMX repository's services: stored files (StorageProvider), the data provider,
' users' God mode (DMXUser), categories, settings tables and the download API.
Imports DotNetNuke.Data
Imports Welnovel.DNN.Modules.DMX.Entities.Entries

Namespace Welnovel.DNN.Modules.DMX.Services.Storage
  ''' <summary>Files kept under the portal's home folder, in DMX/.</summary>
  Public Class StorageProvider
    Private ReadOnly _folder As String

    Private Sub New(portalId As Integer)
      _folder = IO.Path.Combine(DotNetNuke.Entities.Portals.PortalSettings.GetPortalSettings(portalId).HomeDirectoryMapPath, "DMX")
    End Sub

    Public Shared Function Instance(PortalId As Integer) As StorageProvider
      Return New StorageProvider(PortalId)
    End Function

    ''' <summary>Copies the file in; runs before AddEntry, so it names the stored copy itself.</summary>
    Public Function StoreFile(objEntry As EntryInfo, SourcePath As String, FileName As String, DeleteSource As Boolean) As Boolean
      Try
        IO.Directory.CreateDirectory(_folder)
        objEntry.StoredFileName = Guid.NewGuid.ToString("N") & "_" & IO.Path.GetFileName(FileName)
        IO.File.Copy(SourcePath, IO.Path.Combine(_folder, objEntry.StoredFileName))
        If DeleteSource Then IO.File.Delete(SourcePath)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function

    Public Function RetrieveFile(objEntry As EntryInfo) As IO.Stream
      Return IO.File.OpenRead(IO.Path.Combine(_folder, objEntry.StoredFileName))
    End Function

    Public Sub DeleteFile(PortalId As Integer, EntryId As Integer)
      Dim entry As EntryInfo = EntriesController.GetEntry(PortalId, EntryId)
      If entry IsNot Nothing AndAlso entry.StoredFileName <> "" Then IO.File.Delete(IO.Path.Combine(_folder, entry.StoredFileName))
    End Sub
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Data
  Public Class DataProvider
    Public Shared Function Instance() As DataProvider
      Return New DataProvider
    End Function

    ''' <summary>
    ''' Entries of the portal (e) selected by WhereClause, collections and files as the flags ask,
    ''' only the rows the user may view, with IsCollection added.
    ''' </summary>
    Public Function GetEntriesByPortal(PortalId As Integer, UserId As Integer, IncludeHidden As Boolean, Depth As Integer, FilesOnly As Boolean, IncludeCollections As Boolean, IncludeFiles As Boolean, Recursive As Boolean, IncludeDeleted As Boolean, CountOnly As Boolean, Locale As String, WhereClause As String, OrderBy As String) As IDataReader
      Dim sql As String = "SELECT " & EntriesController.Columns & " FROM DMX_Entries e " & WhereClause.Replace("{databaseOwner}", "").Replace("{objectQualifier}", "")
      Return Filter(SqliteHelper.ExecuteTable("SELECT * FROM (" & sql & ") e WHERE e.PortalId=@p0 AND (@p1 OR e.Hidden=0) AND (e.EntryType LIKE 'Collection%' AND @p2 OR e.EntryType NOT LIKE 'Collection%' AND @p3)", PortalId, IncludeHidden, IncludeCollections, IncludeFiles), UserId)
    End Function

    ''' <summary>The entries in a category that the user may view.</summary>
    Public Function GetEntriesByCategory(PortalId As Integer, CategoryId As Integer, UserId As Integer) As IDataReader
      Return Filter(SqliteHelper.ExecuteTable("SELECT " & EntriesController.Columns & " FROM DMX_Entries e JOIN DMX_EntryCategories ec ON ec.EntryId=e.EntryId WHERE e.PortalId=@p0 AND ec.CategoryId=@p1 AND e.Deleted=0 AND e.Hidden=0", PortalId, CategoryId), UserId)
    End Function

    Private Shared Function Filter(entries As DataTable, userId As Integer) As IDataReader
      entries.Columns.Add("IsCollection", GetType(Boolean))
      For Each row As DataRow In entries.Select()
        Dim entry As EntryInfo = EntryInfo.FromRow(row)
        If entry.CanView(userId) Then row("IsCollection") = entry.IsCollection Else row.Delete()
      Next
      entries.AcceptChanges()
      Return entries.CreateDataReader()
    End Function

    Public Function GetCategoriesByPortal(PortalId As Integer, Locale As String) As IDataReader
      Return SqliteHelper.ExecuteReader("SELECT CategoryId AS id, CategoryId, ParentId, CategoryName, ViewOrder FROM DMX_Categories WHERE PortalId=@p0", PortalId)
    End Function

    Public Function GetExtensionsByPortal(PortalId As Integer) As IDataReader
      Return SqliteHelper.ExecuteReader("SELECT ExtensionKey, Custom, IsPrivate FROM DMX_Extensions WHERE PortalId=@p0", PortalId)
    End Function

    Public Function NumberOfDMXPortals() As Integer
      Return CInt(SqliteHelper.ExecuteScalar("SELECT COUNT(DISTINCT PortalId) FROM DMX_Extensions"))
    End Function
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.AccountConfig
  Public Class DMXUser
    Public Property UserID As Integer = -1
    Public Property IsInGodMode As Boolean

    Public Shared Function GetCurrentUser() As DMXUser
      Dim info As DotNetNuke.Entities.Users.UserInfo = DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo()
      Return New DMXUser With {.UserID = info.UserID, .IsInGodMode = info.IsSuperUser}
    End Function

    Friend Shared Function IsSuperUser(userId As Integer) As Boolean
      Return userId >= 0 AndAlso CBool(If(SqliteHelper.ExecuteScalar("SELECT IsSuperUser FROM Users WHERE UserID=@p0", userId), False))
    End Function
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Common
  Public Class CategoryUtils
    ''' <summary>The ids "cat&lt;id&gt;" from the categories root (cat0) down to the category.</summary>
    Public Shared Function GetCategoryNodeChain(PortalId As Integer, CategoryId As Integer) As Hashtable
      Dim chain As New Hashtable
      chain("cat0") = 0
      Dim id As Object = CategoryId
      While id IsNot Nothing AndAlso CInt(id) > 0
        chain("cat" & id.ToString) = CInt(id)
        id = SqliteHelper.ExecuteScalar("SELECT ParentId FROM DMX_Categories WHERE PortalId=@p0 AND CategoryId=@p1", PortalId, CInt(id))
      End While
      Return chain
    End Function
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Common.Settings
  ''' <summary>
  ''' Settings of a portal (-1: the host) stored as SettingPrefix + key in DMX_Settings. WriteXml
  ''' and ReadXml carry the ManagedKeys properties' values.
  ''' </summary>
  Public MustInherit Class DMXSettingsTable
    Private ReadOnly _portalId As Integer
    Private ReadOnly _settings As New Hashtable

    Protected Sub New(PortalId As Integer)
      _portalId = PortalId
      For Each row As DataRow In SqliteHelper.ExecuteTable("SELECT SettingName, SettingValue FROM DMX_Settings WHERE PortalId=@p0", PortalId).Rows
        _settings(CStr(row(0))) = CStr(row(1))
      Next
    End Sub

    Public MustOverride ReadOnly Property SettingPrefix As String
    Public MustOverride ReadOnly Property ManagedKeys As String()

    Public Overridable Sub UpdateSettings()
      SaveSettings()
    End Sub

    Protected Sub GetSetting(Key As String, ByRef Value As String)
      If _settings.ContainsKey(SettingPrefix & Key) Then Value = CStr(_settings(SettingPrefix & Key))
    End Sub

    Protected Sub GetSetting(Key As String, ByRef Value As Integer)
      Dim parsed As Integer
      If Integer.TryParse(CStr(_settings(SettingPrefix & Key)), parsed) Then Value = parsed
    End Sub

    Protected Sub SetSetting(Key As String, Value As String)
      _settings(SettingPrefix & Key) = Value
    End Sub

    Protected Sub SaveSettings()
      For Each key As String In ManagedKeys
        If _settings.ContainsKey(SettingPrefix & key) Then SqliteHelper.ExecuteNonQuery("INSERT OR REPLACE INTO DMX_Settings (PortalId, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", _portalId, SettingPrefix & key, _settings(SettingPrefix & key))
      Next
    End Sub

    Public Sub WriteXml(ByRef Xml As String)
      Dim root As New XElement("Settings")
      For Each key As String In ManagedKeys
        root.Add(New XElement(key, CallByName(Me, key, CallType.Get)))
      Next
      Xml = root.ToString
    End Sub

    Public Sub ReadXml(Xml As String)
      If Xml = "" Then Return
      For Each element As XElement In XElement.Parse(Xml).Elements
        If Array.IndexOf(ManagedKeys, element.Name.LocalName) >= 0 Then CallByName(Me, element.Name.LocalName, CallType.Let, element.Value)
      Next
    End Sub
  End Class
End Namespace

Namespace Welnovel.DNN.Modules.DMX.Services
  ''' <summary>The download API: streams a stored file to a user who may view its entry.</summary>
  Public Class DownloadHandler
    Implements IHttpHandler

    Public ReadOnly Property IsReusable As Boolean Implements IHttpHandler.IsReusable
      Get
        Return True
      End Get
    End Property

    Public Sub ProcessRequest(context As HttpContext) Implements IHttpHandler.ProcessRequest
      Dim portalId, entryId As Integer
      Integer.TryParse(context.Request.QueryString("PortalId"), portalId)
      Integer.TryParse(context.Request.QueryString("EntryId"), entryId)
      Dim entry As EntryInfo = EntriesController.GetEntry(portalId, entryId)
      If entry Is Nothing OrElse entry.StoredFileName = "" Then
        context.Response.StatusCode = 404
      ElseIf Not entry.CanView(DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo().UserID) Then
        context.Response.StatusCode = 403
      Else
        context.Response.ContentType = MimeMapping.GetMimeMapping(entry.OriginalFileName)
        context.Response.AddHeader("Content-Disposition", "inline; filename=""" & IO.Path.GetFileName(entry.OriginalFileName) & """")
        Using file As IO.Stream = Storage.StorageProvider.Instance(portalId).RetrieveFile(entry)
          file.CopyTo(context.Response.OutputStream)
        End Using
      End If
    End Sub
  End Class
End Namespace
