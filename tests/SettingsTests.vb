Imports Xunit

''' <summary>The module's settings page (admin) and the category selection.</summary>
Public Class SettingsTests
  ''' <summary>
  ''' Builds the URL that opens a module's settings control (ctl=Settings) on a tab.
  ''' </summary>
  Private Shared Function Form(moduleId As Integer, tabId As Integer) As String
    Return "/Default.aspx?tabid=" & tabId & "&mid=" & moduleId & "&ctl=Settings"
  End Function

  <Fact>
  Public Sub SettingsPageShowsTheStoredValues()
    Dim page As String = New Site("admin").Html(Form(1, 1))
    ' These assertions read the seeded values for module 1. The selected file, the 1200 cache
    ' time, the unchecked Cat2 box and the checked ShowAllFolders box are what the round trip in
    ' the next test is checked against.
    Assert.Contains("<option selected=""selected"" value=""1"">Library (Collection)</option>", page)
    Assert.Matches("<select name=""Settings\$ddControlToLoad"" id=""Settings_ddControlToLoad"">\s*<option selected=""selected"" value="""">Default</option>\s*<option value=""welnovel/dmx/addons/docview/viewdoc.ascx"">ViewDoc.ascx</option>\s*<option value=""welnovel/dmx/addons/docview/viewdocajax.ascx"">ViewDocAjax.ascx</option>\s*</select>", page)
    Assert.Contains("value=""1200"" name=""Settings$txtCacheTime""", page)
    Assert.Contains("<input type=""checkbox"" name=""checker_p_Cat2"" />", page)
    Assert.Contains("<input id=""Settings_chkShowAllFolders"" type=""checkbox"" name=""Settings$chkShowAllFolders"" checked=""checked"" />", page)
    ' The same URL, opened by a non-admin session, must not show the form.
    Assert.Contains("Access denied", New Site("user").Html(Form(1, 1)))
  End Sub

  <Fact>
  Public Sub UpdateStoresEveryValueAndTheModuleShowsThem()
    Dim admin As New Site("admin")
    ' The post starts from the rendered form, so hidden state fields travel with it. A Nothing
    ' value removes a checkbox the way a browser leaves out an unchecked box. __EVENTTARGET names
    ' the update button as the postback source.
    Dim response As Net.Http.HttpResponseMessage = admin.Post(Form(5, 5), admin.Html(Form(5, 5)), {"__EVENTTARGET", "cmdUpdate"}, {"Settings$FileSelect", "2"},
      {"Settings$ddControlToLoad", "welnovel/dmx/addons/docview/viewdoc.ascx"}, {"Settings$txtCacheTime", "0"}, {"Settings$txtMaxWidth", "100"}, {"Settings$txtMaxHeight", "80"},
      {"checker_p_Cat2", "on"}, {"checker_p_Cat3", "on"}, {"Settings$chkInclusive", Nothing}, {"Settings$chkShowAllFolders", Nothing})
    ' The client does not follow redirects, so a successful update shows up as a redirect back to
    ' the plain tab URL.
    Assert.Equal("/Default.aspx?tabid=5", response.Headers.Location.OriginalString)
    ' The two checked boxes Cat2 and Cat3 are stored as ";2;3;", delimited at both ends. This is
    ' the format ModuleSettingsTests feeds to WhereClause.
    Assert.Equal(";2;3;", Site.Sql("SELECT SettingValue FROM ModuleSettings WHERE ModuleID=5 AND SettingName='Categories'"))
    Assert.Equal("False", Site.Sql("SELECT SettingValue FROM ModuleSettings WHERE ModuleID=5 AND SettingName='ShowAllFolders'"))
    Assert.Contains("<ul class=""DocViewCollection""><li><a href=""/Default.aspx?tabid=5&EntryId=10"">Chart (png)</a></li><li><a href=""/Default.aspx?tabid=5&EntryId=18"">Poster (large png)</a></li></ul>", admin.Html("/Default.aspx?tabid=5"))
    ' Entry 18 is 500x250 on tab 4. With MaxWidth 100, the scale is 100/500 = 0.2, which gives
    ' 100x50. The height of 50 is within MaxHeight 80, so width is the limit that applies.
    Assert.Contains("style=""height:50px;width:100px;""", admin.Html("/Default.aspx?tabid=5&EntryId=18"))
    ' Cache time 0 means an anonymous visitor sees the changed file at once. On tab 4, by
    ' contrast, the cached text persists (ViewTests).
    Dim id As Integer = Site.AddTextEntry("uncached")
    Assert.Contains("uncached", New Site().Html("/Default.aspx?tabid=5&EntryId=" & id))
    Site.ChangeTextEntry(id, "fresh")
    Assert.Contains("fresh", New Site().Html("/Default.aspx?tabid=5&EntryId=" & id))
    ' Reloading the form checks the round trip: the category box is checked, the tree root node is
    ' expanded and the stored control is selected.
    Dim stored As String = admin.Html(Form(5, 5))
    Assert.Contains("<input type=""checkbox"" name=""checker_p_Cat2"" checked=""checked"" />", stored)
    Assert.Contains("<li data-id=""Cat1"" class=""DMXRootTreeNode""><a class=""expander"" href=""#"">-</a>", stored)
    Assert.Contains("<option selected=""selected"" value=""welnovel/dmx/addons/docview/viewdoc.ascx"">", stored)
    ' The second post reuses the stored page's fields and changes only the file and the control.
    ' The empty control value means Default.
    admin.Post(Form(5, 5), stored, {"__EVENTTARGET", "cmdUpdate"}, {"Settings$FileSelect", "4"}, {"Settings$ddControlToLoad", ""})
    Assert.Contains("<div class=""DocViewText Normal"">Read me first.", admin.Html("/Default.aspx?tabid=5"))
  End Sub

  <Fact>
  Public Sub NumbersThatAreEmptyOrNotNumbersAreRefused()
    Dim admin As New Site("admin")
    Dim response As Net.Http.HttpResponseMessage = admin.Post(Form(1, 1), admin.Html(Form(1, 1)), {"__EVENTTARGET", "cmdUpdate"}, {"Settings$txtCacheTime", "soon"}, {"Settings$txtMaxWidth", ""})
    Dim page As String = response.Content.ReadAsStringAsync().Result
    ' A refused update re-renders the page with status 200 instead of redirecting.
    Assert.Equal(Net.HttpStatusCode.OK, response.StatusCode)
    Assert.Contains("The cache time must be a whole number", page)
    Assert.Contains("Enter the maximum width", page)
    ' No CacheTime row may exist for module 1 afterwards, so a validation failure writes nothing.
    Assert.Null(Site.Sql("SELECT SettingValue FROM ModuleSettings WHERE ModuleID=1 AND SettingName='CacheTime'"))
  End Sub

  <Fact>
  Public Sub StoredControlNoLongerThereLeavesDefaultSelected()
    ' INSERT OR REPLACE lets this setup run again on the same site database. The stored control
    ' file is not among the listed options.
    Site.Sql("INSERT OR REPLACE INTO Modules VALUES (99, 99, 'Gone', 0); INSERT OR REPLACE INTO ModuleSettings VALUES (99, 'ControlToLoad', 'welnovel/dmx/addons/docview/gone.ascx')")
    ' The non-greedy match takes only the control dropdown out of the page.
    Dim list As String = Text.RegularExpressions.Regex.Match(New Site("admin").Html(Form(99, 99)), "<select name=""Settings\$ddControlToLoad""[\s\S]*?</select>").Value
    Assert.Matches("^<select [^>]*>\s*<option value="""">Default</option>", list)
    ' The stale value matches no option, so none is marked selected. Default is merely first.
    Assert.DoesNotContain("selected", list)
  End Sub
End Class
