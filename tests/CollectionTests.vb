Imports Xunit

''' <summary>The collection tree with its details pane, its callbacks, the Ajax view, tree XML and "mail me".</summary>
Public Class CollectionTests
  Private Const Tree As String = "/Default.aspx?tabid=1"

  <Fact>
  Public Sub PostedStateSelectsItsNodeAndExpandsThePath()
    Dim browser As New Site
    Dim page As String = browser.Html(Tree)
    ' A fresh page carries the hidden state with an empty seventh part. Posting the same numbers
    ' with ent3 there must select that node and write the posted state back unchanged.
    Assert.Contains("value=""192|589|439|350|439|234||""", page)
    Dim posted As String = browser.Post(Tree, page, {"Dispatch$ViewCollection$hidStuff", "192|589|439|350|439|234|ent3|"}).Content.ReadAsStringAsync().Result
    Assert.Contains("<li data-id=""ent3"" class=""DMXTreeNode selected"">", posted)
    Assert.Contains("value=""192|589|439|350|439|234|ent3|""", posted)
  End Sub

  <Fact>
  Public Sub EntryIdSelectsItsNodeAndShowsDetails()
    Dim browser As New Site
    Dim collection As String = browser.Html(Tree & "&EntryId=3")
    Assert.Contains("<li data-id=""ent3"" class=""DMXTreeNode selected"">", collection)
    Assert.Matches("<h3>.*Archive</h3>", collection)
    Dim document As String = browser.Html(Tree & "&EntryId=10")
    Assert.Contains("<li data-id=""ent10"" class=""DMXTreeNode selected""><input type=""checkbox"" name=""checker_p_ent10"" /> <a class=""node""", document)
    ' For a document, the state names its collection, ent2, in the seventh part and the entry id,
    ' 10, in the eighth, while the tree selects the document node itself.
    Assert.Contains("value=""192|589|439|350|439|234|ent2|10""", document)
    Assert.Contains("<img src=""/DesktopModules/Welnovel/DMX/API/Entries/Download?PortalId=0&amp;EntryId=10""", document)
    ' The anonymous browser may not view entry 17, so the tree renders empty and no details header
    ' appears.
    Dim denied As String = browser.Html(Tree & "&EntryId=17")
    Assert.Contains("class=""TreeView""><ul></ul></div>", denied)
    Assert.DoesNotContain("<h3>", denied)
  End Sub

  <Fact>
  Public Sub TreeCallbackAnswersTheTreeExpandedToTheNode()
    Dim answer As String = New Site().Callback(Tree, "TreeviewCallBack", "ent3")
    Assert.StartsWith("<div id=""Dispatch_ViewCollection_TreeView1"" class=""TreeView"">", answer)
    Assert.Contains("<li data-id=""ent3"" class=""DMXTreeNode selected"">", answer)
    ' Exactly one ent2 node shows the tree is expanded along the path to ent3 without repeating a
    ' collection. The answer is a fragment, not a whole page.
    Assert.Equal(1, Text.RegularExpressions.Regex.Matches(answer, "data-id=""ent2""").Count)
    Assert.DoesNotContain("<form", answer)
  End Sub

  <Fact>
  Public Sub DetailsCallbackAnswersHeaderAndViewerOrWhyNot()
    Dim browser As New Site
    Dim details As String = browser.Callback(Tree, "DetailsCallBack", "ent4")
    Assert.Matches("^<div class=""DocViewHeader"" data-entry=""ent4"">[\s\S]*Readme</h3>[\s\S]*Read me first\.<br />", details)
    Assert.Contains("You do not have access to this document.", browser.Callback(Tree, "DetailsCallBack", "ent17"))
    ' A non-numeric id fails the Integer conversion, and the callback answers with the exception
    ' message, HTML-encoded, instead of an error page.
    Assert.Equal("Conversion from string &quot;x&quot; to type &#39;Integer&#39; is not valid.", browser.Callback(Tree, "DetailsCallBack", "entx"))
  End Sub

  <Fact>
  Public Sub MailMeSendsOneMailListingTheChosenDocuments()
    Dim mail As String = IO.Path.Combine(Site.Folder, "App_Data", "Mail")
    ' Mail is written as files to App_Data/Mail. Counting before and after, and taking the newest
    ' by write time, rely on tests not running in parallel, which the assembly setting ensures.
    Dim before As Integer = IO.Directory.GetFiles(mail).Length
    ' Signed in as "user", the callback mails ent2 and ent17 together. The mail lists documents by
    ' name and link, but not the collections Reports and Archive.
    Assert.Equal("<p>A mail listing the chosen documents was sent to user@example.test.</p>", New Site("user").Callback(Tree, "CommandWithFeedbackCallback", "mailme", "ent2;ent17"))
    Dim sent As String() = IO.Directory.GetFiles(mail).OrderBy(Function(f) IO.File.GetLastWriteTime(f)).ToArray()
    Assert.Equal(before + 1, sent.Length)
    Dim text As String = IO.File.ReadAllText(sent.Last())
    Assert.Contains("To: user@example.test", text)
    Assert.Contains("Quarterly report: http://localhost", text)
    Assert.DoesNotContain("Reports:", text)
    Assert.DoesNotContain("Archive:", text)
    Assert.Contains("Private notes: http://localhost", text)
    ' The anonymous browser has no address, so nothing is sent and the feedback says so.
    Assert.Equal("<p>No e-mail address to send to.</p>", New Site().Callback(Tree, "CommandWithFeedbackCallback", "mailme", "ent4"))
  End Sub

  <Fact>
  Public Sub AjaxViewLoadsEntriesByCallback()
    Dim browser As New Site
    ' The Ajax view on tab 3 fetches ent1 through loadFirst, and each child listed in a collection
    ' links to the same callback.
    Assert.Contains("function loadFirst() { DetailsCallBack.Callback('ent1'); }", browser.Html("/Default.aspx?tabid=3"))
    Dim listing As String = browser.Callback("/Default.aspx?tabid=3", "DetailsCallBack", "ent2")
    Assert.Contains("<li><a href=""JavaScript:DetailsCallBack.Callback('ent3');"">Archive</a></li>", listing)
    Assert.Matches("data-entry=""ent0"">\s*<h3>.*Documents</h3>", browser.Callback("/Default.aspx?tabid=3", "DetailsCallBack", "ent0"))
    Assert.Contains("You do not have access to this document.", browser.Callback("/Default.aspx?tabid=3", "DetailsCallBack", "ent17"))
    Assert.Equal("Conversion from string &quot;x&quot; to type &#39;Integer&#39; is not valid.", browser.Callback("/Default.aspx?tabid=3", "DetailsCallBack", "entx"))
  End Sub

  <Fact>
  Public Sub TreeContentsPageAnswersTheChildrenAsXml()
    Const page As String = "/DesktopModules/Welnovel/DMX/Addons/DocView/GetTreeviewContents.aspx?TabId=1&ModuleId=1&NodeId="
    Dim browser As New Site
    Dim collection As Net.Http.HttpResponseMessage = browser.Fetch(page & "ent2")
    Assert.Equal("text/xml", collection.Content.Headers.ContentType.MediaType)
    ' The children of ent2 come back as XML nodes. The collection ent3 gets a ContentCallbackUrl
    ' so its own children load later, and the document ent10 is a checkable leaf with its entry id
    ' as Value.
    Assert.Matches("^<TreeView><Node ID=""ent3"" Text=""Archive"" [^>]*ContentCallbackUrl=[^>]*/><Node ID=""ent10"" Text=""Chart \(png\)"" Value=""10"" NavigateUrl=""[^""]*"" CssClass=""DMXTreeNode"" ShowCheckBox=""true"" />", collection.Content.ReadAsStringAsync().Result)
    Assert.Matches("^<TreeView><Node ID=""cat2"" Text=""Budgets"" [^>]*/><Node ID=""ent7"" Text=""Quarterly report"" [^>]*/><Node ID=""ent2"" Text=""Reports""", browser.Html(page & "cat1"))
    ' Without TabId and ModuleId, the page answers with nothing but whitespace.
    Assert.Equal("", browser.Html("/DesktopModules/Welnovel/DMX/Addons/DocView/GetTreeviewContents.aspx?NodeId=ent2").Trim)
  End Sub
End Class
