Imports Xunit

''' <summary>The started site shows the DocView module with its tree.</summary>
Public Class SiteTests
  <Fact>
  Public Sub LibraryTabShowsTheModuleWithItsTree()
    Dim page As String = New Site().Html("/Default.aspx?tabid=1")
    Assert.Contains("<h2 class=""Head"">Document Library</h2>", page)
    Assert.Matches("class=""TreeView""><ul><li data-id=""ent1"".*>Library</a><ul><li data-id=""ent2""", page)
    Assert.Contains(">Categories</a>", page)
  End Sub

  <Fact>
  Public Sub SignInSwitchesUsers()
    Dim browser As New Site("admin")
    Assert.Contains("User: Portal Administrator", browser.Html("/Default.aspx?tabid=1"))
    browser.Html("/Login.aspx?user=")
    Assert.DoesNotContain("Portal Administrator", browser.Html("/Default.aspx?tabid=1"))
  End Sub
End Class
