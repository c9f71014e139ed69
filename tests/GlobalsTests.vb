Imports Xunit

''' <summary>Globals.GetFileType and GetChildId, and WordParser's conversion of a .docx.</summary>
Public Class GlobalsTests
  Implements IDisposable

  Private ReadOnly db As New TestDatabase

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  <Fact>
  Public Sub FileTypeMatchesWholeEntriesOfPublicTypes()
    ' Case and a leading dot do not matter, but the extension must match an entry whole: "tex"
    ' does not match "text", and .key also falls to File.Unknown.
    Assert.Equal("File.Text", Globals.GetFileType(0, ".TXT"))
    Assert.Equal("File.Text", Globals.GetFileType(0, "text"))
    Assert.Equal("File.Unknown", Globals.GetFileType(0, "tex"))
    Assert.Equal("File.Unknown", Globals.GetFileType(0, ".key"))
    Assert.Equal("File.Unknown", Globals.GetFileType(0, ".zzz"))
  End Sub

  <Fact>
  Public Sub ChildOfOlderVersionIsDeletedWithItsFile()
    Dim parent As Integer = db.AddEntry(0, "Report", "File.Microsoft_Word")
    Dim child As Integer = db.AddEntry(parent, "KEY", "File.Htm", New Byte() {60}, "k.htm")
    ' The child gets the marker name and version 2 that GetChildId looks for.
    db.Run("UPDATE DMX_Entries SET OriginalFileName='host[1]', Version=2 WHERE EntryId=@p0", child)
    ' The stored name is read first because the entry is gone after the next calls.
    Dim stored As String = Entities.Entries.EntriesController.GetEntry(0, child).StoredFileName
    Assert.Equal(child, Globals.GetChildId(0, parent, 2, "host[1]", -1))
    ' Asking for version 3 yields the passed -1 and removes the older child together with its
    ' file, so this call must follow the version 2 lookup.
    Assert.Equal(-1, Globals.GetChildId(0, parent, 3, "host[1]", -1))
    Assert.Null(Entities.Entries.EntriesController.GetEntry(0, child))
    Assert.False(IO.File.Exists(IO.Path.Combine(db.Folder, "Portals", "0", "DMX", stored)))
  End Sub

  <Fact>
  Public Sub WordParserStoresHtmlAndPictureAsHiddenChildren()
    Dim parent As Integer = db.AddEntry(0, "Report", "File.Microsoft_Word", IO.File.ReadAllBytes(TestDatabase.RepoFile("stubs/site/Portals/0/DMX/sample.docx")), "report.docx")
    Dim entry As Entities.Entries.EntryInfo = Entities.Entries.EntriesController.GetEntry(0, parent)
    ' GetChildId later matches the marker passed here, with version 1, to return the parser's
    ' EntryId.
    Dim parser As New WordParser(0, Services.Storage.StorageProvider.Instance(0).RetrieveFile(entry), db.Folder, entry, "host[" & parent & "]", False)
    Assert.True(parser.EntryId > 0)
    Dim children As List(Of Entities.Entries.EntryInfo) = Entities.Entries.EntriesController.GetCollectionContents(0, parent, -1, False, "", False, False, False, True)
    Dim html As Entities.Entries.EntryInfo = children.Single(Function(c) c.EntryType = "File.Htm")
    Dim picture As Entities.Entries.EntryInfo = children.Single(Function(c) c.EntryType = "File.Png")
    Assert.True(html.Hidden And picture.Hidden)
    Assert.Equal(parser.EntryId, Globals.GetChildId(0, parent, 1, "host[" & parent & "]", -1))
    Dim text As String = New IO.StreamReader(Services.Storage.StorageProvider.Instance(0).RetrieveFile(html)).ReadToEnd()
    Assert.Contains("<b>in bold</b>", text)
    ' The HTML refers to the stored picture through the Download API, and it is a fragment without
    ' a body tag.
    Assert.Contains("<img src=""/DesktopModules/Welnovel/DMX/API/Entries/Download?EntryId=" & picture.EntryId & "&PortalId=0""", text)
    Assert.DoesNotContain("<body", text)
  End Sub
End Class
