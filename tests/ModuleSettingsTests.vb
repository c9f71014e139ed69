Imports Xunit

''' <summary>ModuleSettings.WhereClause run against the repository stand-in's entries.</summary>
Public Class ModuleSettingsTests
  Implements IDisposable

  Private ReadOnly db As New TestDatabase
  ''' <summary>
  ''' Entry ids returned by AddEntry in the constructor. xUnit builds a new instance for each test,
  ''' so each test gets its own database, and Dispose deletes it afterwards.
  ''' </summary>
  Private ReadOnly folder, tagged, both, plain, hidden As Integer

  Public Sub New()
    folder = db.AddEntry(0, "Folder", "Collection")
    tagged = db.AddEntry(0, "Tagged", "File.Text")
    both = db.AddEntry(0, "Both", "File.Text")
    plain = db.AddEntry(0, "Plain", "File.Text")
    hidden = db.AddEntry(0, "Gone", "File.Text")
    ' The "Gone" entry is marked Deleted, so no expected list in these tests ever contains it.
    db.Run("UPDATE DMX_Entries SET Deleted=1 WHERE EntryId=@p0", hidden)
    ' This links Tagged to category 3, Both to 3 and 7, and Gone to 3. Folder and Plain get no
    ' categories. Every expected list below follows from these links.
    db.Run("INSERT INTO DMX_EntryCategories VALUES (@p0, 3), (@p1, 3), (@p1, 7), (@p2, 3)", tagged, both, hidden)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  Private Function Listed(categories As String, inclusive As Boolean, showAllFolders As Boolean) As String
    Dim settings As New Common.ModuleSettings(0, 5) With {.Categories = categories, .Inclusive = inclusive, .ShowAllFolders = showAllFolders}
    ' The clause is joined with "0" and passed as GetEntriesByPortal's filter argument, so the
    ' tests exercise WhereClause exactly as the module completes it.
    Dim table As DataTable = DotNetNuke.Common.Globals.ConvertDataReaderToDataTable(Data.DataProvider.Instance().GetEntriesByPortal(0, -1, False, -1, False, True, True, False, False, False, "", settings.WhereClause & "0", ""))
    ' Titles are sorted before joining, so each expectation is alphabetical whatever order the
    ' query returns rows in.
    Return String.Join(",", table.Select("", "Title").Select(Function(row) CStr(row("Title"))))
  End Function

  <Fact>
  Public Sub NoCategoriesListsEveryEntryNotDeleted()
    Assert.Equal("Both,Folder,Plain,Tagged", Listed("", False, True))
  End Sub

  <Fact>
  Public Sub AnyCategoryMatchesUnlessInclusive()
    ' When not inclusive, one shared category is enough: Tagged and Both have 3. Only inclusive
    ' mode requires both 3 and 7, which leaves Both. Folder stays in both results because
    ' ShowAllFolders is on.
    Assert.Equal("Both,Folder,Tagged", Listed(";3;7;", False, True))
    Assert.Equal("Both,Folder", Listed(";3;7;", True, True))
  End Sub

  <Fact>
  Public Sub FoldersNeedTheCategoriesWithoutShowAllFolders()
    ' With ShowAllFolders off, Folder needs category 7 like any other entry, and it has none.
    Assert.Equal("Both", Listed(";7;", False, False))
  End Sub

  <Fact>
  Public Sub NonNumericIdsAreLeftOut()
    ' "x" and "1 OR 1=1" are dropped, leaving only 7. The result therefore matches ";7;", not
    ' every entry.
    Assert.Equal("Both,Folder", Listed(";x;7;1 OR 1=1;", False, True))
    ' When no id is numeric, the filter acts as if it were empty.
    Assert.Equal("Both,Folder,Plain,Tagged", Listed("x;y", False, True))
  End Sub
End Class
