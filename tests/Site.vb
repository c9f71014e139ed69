Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>A browser of the running stand-in site (DOCVIEW_URL), signed in as a sample user or anonymous.</summary>
Public Class Site
  ''' <summary>
  ''' The environment variable overrides the local default address.
  ''' </summary>
  Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("DOCVIEW_URL"), "http://localhost:8089")
  ''' <summary>
  ''' Without an override, the site folder is the one holding build/test/site/web.config, found by
  ''' walking up from the test binaries.
  ''' </summary>
  Public Shared ReadOnly Folder As String = If(Environment.GetEnvironmentVariable("DOCVIEW_SITE"), IO.Path.GetDirectoryName(TestDatabase.RepoFile("build/test/site/web.config")))
  ''' <summary>
  ''' Each Site has its own cookie container, so a login persists across its requests and sessions
  ''' stay apart. Redirects are not followed, so tests can read Location headers.
  ''' </summary>
  Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer, .AllowAutoRedirect = False})

  Public Sub New(Optional user As String = Nothing)
    ' Signs in through Login.aspx. With no user the session stays anonymous.
    If user IsNot Nothing Then Fetch("/Login.aspx?user=" & user)
  End Sub

  ''' <summary>Runs SQL on the site's database.</summary>
  Public Shared Function Sql(query As String, ParamArray args As Object()) As Object
    ' This assigns SqliteHelper's shared connection string on every call. TestDatabase sets the
    ' same shared value, so whichever ran last decides which database later calls reach.
    DotNetNuke.Data.SqliteHelper.ConnectionString = "Data Source=" & IO.Path.Combine(Folder, "App_Data", "site.db")
    ' Returns one scalar. SettingsTests relies on Nothing coming back when no row matches.
    Return DotNetNuke.Data.SqliteHelper.ExecuteScalar(query, args)
  End Function

  ''' <summary>Adds a text entry of its own (in Archive, entry 3) with a stored file, and returns its id.</summary>
  Public Shared Function AddTextEntry(content As String) As Integer
    ' A fresh GUID name keeps repeated runs from overwriting each other's files.
    Dim name As String = Guid.NewGuid.ToString("N") & ".txt"
    IO.File.WriteAllText(IO.Path.Combine(Folder, "Portals", "0", "DMX", name), content)
    ' The file name is used as both original and stored name. last_insert_rowid in the same batch
    ' returns the new id, and CInt narrows SQLite's 64-bit integer.
    Return CInt(Sql("INSERT INTO DMX_Entries (PortalId, CollectionId, Title, EntryType, OriginalFileName, StoredFileName) VALUES (0, 3, 'Scratch', 'File.Text', @p0, @p0); SELECT last_insert_rowid()", name))
  End Function

  Public Shared Sub ChangeTextEntry(id As Integer, content As String)
    ' Only the file on disk is rewritten; the row is unchanged. Only a viewer that rereads the
    ' file can show the new text.
    IO.File.WriteAllText(IO.Path.Combine(Folder, "Portals", "0", "DMX", CStr(Sql("SELECT StoredFileName FROM DMX_Entries WHERE EntryId=@p0", id))), content)
  End Sub

  Public Function Fetch(path As String) As HttpResponseMessage
    Return client.GetAsync(Url & path).Result
  End Function

  Public Function Html(path As String) As String
    Return Fetch(path).Content.ReadAsStringAsync().Result
  End Function

  ''' <summary>Posts the page's form as a browser would, with the given fields added, replaced or (Nothing) left out.</summary>
  Public Function Post(path As String, page As String, ParamArray fields As String()()) As HttpResponseMessage
    ' Keeps the page's own fields except any named in fields.
    Dim values As List(Of KeyValuePair(Of String, String)) = FormFields(page).Where(Function(f) Not fields.Any(Function(g) g(0) = f.Key)).ToList()
    ' Then appends the given pairs, skipping Nothing values. A Nothing entry therefore removes a
    ' field, and a value replaces it.
    values.AddRange(fields.Where(Function(f) f(1) IsNot Nothing).Select(Function(f) New KeyValuePair(Of String, String)(f(0), f(1))))
    Return client.PostAsync(Url & path, New FormUrlEncodedContent(values)).Result
  End Function

  ''' <summary>Raises the callback whose client object is named callBackId, as its Callback(...) does.</summary>
  Public Function Callback(path As String, callBackId As String, ParamArray params As String()) As String
    Dim page As String = Html(path)
    ' Finds the client id passed to the callback's constructor in the page script. If there is no
    ' match, the id is empty.
    Dim clientId As String = Regex.Match(page, "window\['" & callBackId & "'\] = new ComponentArt\.CallBack\('([^']+)'\)").Groups(1).Value
    Dim fields As New List(Of String()) From {({"Cart_CallBack", clientId})}
    ' Each parameter becomes a repeated Cart_Param field, in order, after Cart_CallBack.
    Dim response As HttpResponseMessage = Post(path, page, fields.Concat(params.Select(Function(p) New String() {"Cart_Param", p})).ToArray())
    Return response.Content.ReadAsStringAsync().Result
  End Function

  ''' <summary>The inputs (checked boxes only), selected options and text areas of the page's form.</summary>
  Public Shared Function FormFields(page As String) As List(Of KeyValuePair(Of String, String))
    Dim fields As New List(Of KeyValuePair(Of String, String))
    For Each input As Match In Regex.Matches(page, "<input ([^>]*)>")
      ' Only double-quoted attributes are read, and their values are HTML-decoded. A repeated
      ' attribute name makes ToDictionary throw.
      Dim attrs As Dictionary(Of String, String) = Regex.Matches(input.Groups(1).Value, "(\w+)=""([^""]*)""").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
      ' Unnamed inputs, unchecked checkboxes and submit buttons are skipped, as a browser would.
      ' Postbacks are raised through __EVENTTARGET instead.
      If Not attrs.ContainsKey("name") OrElse (attrs.GetValueOrDefault("type") = "checkbox" And Not attrs.ContainsKey("checked")) OrElse attrs.GetValueOrDefault("type") = "submit" Then Continue For
      ' A checkbox without a value posts "on", as browsers do.
      fields.Add(New KeyValuePair(Of String, String)(attrs("name"), If(attrs.GetValueOrDefault("value"), "on")))
    Next
    ' The name must be the select's first attribute. Singleline lets the options span lines.
    For Each sel As Match In Regex.Matches(page, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
      ' A select with no selected option yields an empty string from the failed match. That is the
      ' Default value in the settings dropdown.
      Dim chosen As Match = Regex.Match(sel.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
      fields.Add(New KeyValuePair(Of String, String)(sel.Groups(1).Value, WebUtility.HtmlDecode(chosen.Groups(1).Value)))
    Next
    For Each area As Match In Regex.Matches(page, "<textarea name=""([^""]+)""[^>]*>(.*?)</textarea>", RegexOptions.Singleline)
      ' Leading line breaks are trimmed, matching how HTML parsing drops the newline right after
      ' <textarea>.
      fields.Add(New KeyValuePair(Of String, String)(area.Groups(1).Value, WebUtility.HtmlDecode(area.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)))
    Next
    Return fields
  End Function
End Class

Friend Module DictionaryExtensions
  <Runtime.CompilerServices.Extension()>
  Public Function GetValueOrDefault(values As Dictionary(Of String, String), key As String) As String
    ' Returns Nothing for a missing key, which the attribute checks treat as absent.
    Dim value As String = Nothing
    values.TryGetValue(key, value)
    Return value
  End Function
End Module
