Imports DotNetNuke.Data

''' <summary>
''' A fresh SQLite database from the site's schema in a temporary site folder, for tests that run
''' the module's code outside the site.
''' </summary>
Public Class TestDatabase
  Implements IDisposable

  ''' <summary>
  ''' A unique temp folder per instance keeps databases and stored files apart.
  ''' </summary>
  Public ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "docview-" & Guid.NewGuid.ToString("N"))

  Public Sub New()
    ' Portals/0 must exist before files are stored under it.
    IO.Directory.CreateDirectory(IO.Path.Combine(Folder, "Portals", "0"))
    ' This sets shared static state. It redirects every later SqliteHelper call, and the map path,
    ' to this folder until something sets them again.
    SqliteHelper.ConnectionString = "Data Source=" & IO.Path.Combine(Folder, "site.db")
    DotNetNuke.Common.Globals.ApplicationMapPath = Folder
    ' The schema is split on every semicolon. Blank pieces, such as the one after the last
    ' statement, are skipped.
    For Each statement As String In IO.File.ReadAllText(RepoFile("stubs/site/schema.sql")).Split(";"c)
      If statement.Trim <> "" Then Run(statement)
    Next
    ' Seed rows: a portal, three users, one permission row and the extension mappings for entry
    ' types.
    Run("INSERT INTO Portals VALUES (0, 'Docs', 'Portals/0', 'localhost')")
    Run("INSERT INTO Users VALUES (1, 0, 'host', 'Host', 'host@example.test', 1, 1), (2, 0, 'admin', 'Admin', 'admin@example.test', 0, 1), (3, 0, 'user', 'User', 'user@example.test', 0, 0)")
    Run("INSERT INTO DMX_Permissions VALUES (0, 0, -1, 1, 0)")
    Run("INSERT INTO DMX_Extensions VALUES (0, 'File.Text', 'txt;text', 0), (0, 'File.Png', 'png', 0), (0, 'File.Htm', 'htm;html', 0), (0, 'File.Secret', 'key', 1), (0, 'File.Microsoft_Word', 'docx;doc', 0)")
  End Sub

  Public Shared Function RepoFile(path As String) As String
    ' Walks up from the test binaries until the relative path exists. If it is never found, Parent
    ' eventually returns Nothing and the loop throws.
    Dim folder As New IO.DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
    While Not IO.File.Exists(IO.Path.Combine(folder.FullName, path))
      folder = folder.Parent
    End While
    Return IO.Path.Combine(folder.FullName, path)
  End Function

  Public Sub Run(sql As String, ParamArray args() As Object)
    SqliteHelper.ExecuteNonQuery(sql, args)
  End Sub

  ''' <summary>Adds an entry (and its stored file, when given) and returns its id.</summary>
  Public Function AddEntry(collectionId As Integer, title As String, entryType As String, Optional content As Byte() = Nothing, Optional fileName As String = "") As Integer
    Dim entry As New Entities.Entries.EntryInfo With {.PortalId = 0, .CollectionId = collectionId, .Title = title, .EntryType = entryType, .OriginalFileName = fileName}
    ' A stored file is written only when content is given. It is first written into the temp
    ' folder, then handed to the storage provider with the entry.
    If content IsNot Nothing Then
      Dim source As String = IO.Path.Combine(Folder, fileName)
      IO.File.WriteAllBytes(source, content)
      Services.Storage.StorageProvider.Instance(0).StoreFile(entry, source, fileName, True)
    End If
    Return Entities.Entries.EntriesController.AddEntry(entry)
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Drops the cached value under this key so the next test does not reuse it.
    HttpRuntime.Cache.Remove("DMXDocViewLicense")
    Try
      ' A failed delete is ignored, leaving the folder in the temp directory.
      IO.Directory.Delete(Folder, True)
    Catch
    End Try
  End Sub
End Class
