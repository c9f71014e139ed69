Imports Xunit

''' <summary>Viewing a document or collection: dispatch, ViewDoc, the viewers, access, downloads and caching.</summary>
Public Class ViewTests
  Private Shared Function ModuleHtml(page As String) As String
    ' Cuts the page at the module container so assertions skip the surrounding page. If the
    ' container is missing, IndexOf returns -1 and Substring throws.
    Return page.Substring(page.IndexOf("<div id=""ctr"))
  End Function

  <Fact>
  Public Sub ModuleViewPicksItsControl()
    Dim browser As New Site
    ' Tab 1's default control shows a tree, while tab 2 shows one text document.
    Assert.Contains("class=""TreeView""", browser.Html("/Default.aspx?tabid=1"))
    Assert.Contains("<div class=""DocViewText Normal"">Read me first.", browser.Html("/Default.aspx?tabid=2"))
    ' Tab 4 forces a specific control, which lists the collection as links with no tree.
    Dim forced As String = browser.Html("/Default.aspx?tabid=4")
    Assert.DoesNotContain("TreeView", forced)
    Assert.Contains("<li><a href=""/Default.aspx?tabid=4&EntryId=2"">Reports</a></li>", forced)
  End Sub

  <Fact>
  Public Sub ViewDocShowsBreadCrumbsHeaderAndViewer()
    Dim page As String = ModuleHtml(New Site().Html("/Default.aspx?tabid=4&EntryId=4"))
    ' The breadcrumb runs from the root collection to the entry, with & encoded in hrefs.
    Assert.Contains("<div class=""BreadCrumbs""><a href=""/Default.aspx?tabid=4&amp;EntryId=1"">Library</a> &gt; <a href=""/Default.aspx?tabid=4&amp;EntryId=4"">Readme</a></div>", page)
    Assert.Matches("<h3>.*Readme</h3>\s*<p class=""Normal"">Start here</p>\s*<a class=""CommandButton"" href=""/DesktopModules/Welnovel/DMX/API/Entries/Download\?PortalId=0&EntryId=4"">Download</a>", page)
    ' The text viewer HTML-encodes the file and turns each line break into <br />.
    Assert.Contains("Read me first.<br />This is the second line &amp; &lt;b&gt;not bold&lt;/b&gt;.<br />", page)
    ' An unknown id gives an error and no breadcrumb.
    Dim missing As String = ModuleHtml(New Site().Html("/Default.aspx?tabid=4&EntryId=999"))
    Assert.Contains("<div class=""NormalRed"">Error: ", missing)
    Assert.DoesNotContain("BreadCrumbs", missing)
  End Sub

  <Fact>
  Public Sub EachViewerShowsItsType()
    Dim browser As New Site
    Dim view As Func(Of Integer, String) = Function(id) ModuleHtml(browser.Html("/Default.aspx?tabid=4&EntryId=" & id))
    Assert.Contains("&lt;config&gt;&lt;item key=&quot;a&quot;&gt;1&lt;/item&gt;", view(5))
    Dim htm As String = view(6)
    ' The HTML viewer keeps the file's markup, but nothing containing "alert" is output.
    Assert.Contains("<p>Hello from the HTML page.</p>", htm)
    Assert.DoesNotContain("alert", htm)
    Assert.Contains("<a href=""/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=0&amp;EntryId=8""><img src=""/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=0&amp;EntryId=8"" alt=""Logo (gif)"" style=""height:20px;width:40px;"" /></a>", view(8))
    ' Entry 18 at 500x250 on tab 4. SettingsTests and the caching test check its scaled size.
    Assert.Contains("style=""height:250px;width:500px;""", view(18))
    Assert.Contains("<embed class=""DocViewEmbed"" src=""/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=0&EntryId=13""", view(13))
    Assert.Contains("<a href=""/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=0&EntryId=16"">Download this file</a>", view(16))
    ' A collection lists its subcollection before its entries.
    Assert.Matches("EntryId=3"">Archive</a></li><li><a [^>]*>Chart \(png\)</a></li><li><a [^>]*>Drawing \(bmp\)", view(2))
  End Sub

  <Fact>
  Public Sub WordDocumentIsConvertedOnceAndAgainForANewVersion()
    Dim editor As New Site("admin")
    ' Reads the URL of the image the Word viewer produced for entry 7. If there is none, it
    ' returns an empty string.
    Dim picture As Func(Of String) = Function() Text.RegularExpressions.Regex.Match(editor.Html("/Default.aspx?tabid=4&EntryId=7"), "<img src=""(/DesktopModules/Welnovel/DMX/API/Entries/Download\?EntryId=\d+&PortalId=0)""").Groups(1).Value
    Dim first As String = picture()
    ' A second view gives the same URL, so the document was not converted again.
    Assert.Equal(first, picture())
    Assert.Equal("image/png", editor.Fetch(first).Content.Headers.ContentType.MediaType)
    ' Raising Version makes the next view convert again. The old image URL then returns 404.
    Site.Sql("UPDATE DMX_Entries SET Version=Version+1 WHERE EntryId=7")
    Dim second As String = picture()
    Assert.NotEqual(first, second)
    Assert.Equal(Net.HttpStatusCode.NotFound, editor.Fetch(first).StatusCode)
    Assert.Equal(2L, Site.Sql("SELECT COUNT(*) FROM DMX_Entries WHERE CollectionId=7"))
  End Sub

  <Fact>
  Public Sub EntryTheUserMayNotViewShowsOnlyNoAccess()
    ' Anonymous visitors see only the refusal: no breadcrumb and no entry title.
    Dim denied As String = ModuleHtml(New Site().Html("/Default.aspx?tabid=4&EntryId=17"))
    Assert.Contains("You do not have access to this document.", denied)
    Assert.DoesNotContain("BreadCrumbs", denied)
    Assert.DoesNotContain("Private notes", denied)
    Assert.Contains("secret plans", New Site("user").Html("/Default.aspx?tabid=4&EntryId=17"))
  End Sub

  <Fact>
  Public Sub CachedViewerServesAnonymousUntilAnEditorViews()
    Dim id As Integer = Site.AddTextEntry("first text")
    Dim anonymous As New Site
    Assert.Contains("first text", anonymous.Html("/Default.aspx?tabid=4&EntryId=" & id))
    Site.ChangeTextEntry(id, "second text")
    ' The anonymous view on tab 4 still shows the first text after the file changed, because it is
    ' served from cache.
    Assert.Contains("first text", anonymous.Html("/Default.aspx?tabid=4&EntryId=" & id))
    ' The admin view reads the file afresh.
    Assert.Contains("second text", New Site("admin").Html("/Default.aspx?tabid=4&EntryId=" & id))
    ' Module 98 shows the same root with MaxWidth 100.
    Site.Sql("INSERT OR REPLACE INTO Modules VALUES (98, 98, 'Small pictures', 0); INSERT OR REPLACE INTO ModuleSettings VALUES (98, 'RootId', '1'), (98, 'ControlToLoad', 'welnovel/dmx/addons/docview/viewdoc.ascx'), (98, 'MaxWidth', '100')")
    Assert.Contains("style=""height:250px;width:500px;""", anonymous.Html("/Default.aspx?tabid=4&EntryId=18"))
    ' The same entry 18, 500x250 on tab 4, is 100x50 on tab 98 (factor 0.2). Cached output from
    ' one module does not leak into another with different settings.
    Assert.Contains("style=""height:50px;width:100px;""", anonymous.Html("/Default.aspx?tabid=98&EntryId=18"))
  End Sub
End Class
