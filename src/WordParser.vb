' Converts a Word document stream into an HTML entry. Aspose.Words saves the document as HTML into
' a temp folder named after a random key, and the body is cut out and optionally cleaned. Each
' other file the save produced is stored as a hidden entry in the collection, and its references
' in the HTML become download links. The rewritten HTML is then stored as a hidden entry too, and
' its id is exposed through EntryId, which is -1 after any failure. The Collection object passed
' in is reused and changed for every entry this adds.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Aspose.Words
Imports Aspose.Words.Drawing

Public Class WordParser
    Private _tmpPath As String
    Private _key As String
    Private _entryId As Integer

    Public Sub New(ByVal PortalId As Integer, ByVal WordStream As Stream, ByVal TempPath As String, ByVal Collection As Entities.Entries.EntryInfo, ByVal IdentificationKey As String, ByVal CleanUpHtml As Boolean)
        Dim l As Aspose.Words.License
        l = New AsposeLicense
        Try
            Dim doc As New Document(WordStream)

            _key = Globals.RandomString(10, 15, Globals.glbRegularCharacters)
            ' The trailing backslash lets file names be appended directly, as in the .htm path
            ' below.
            _tmpPath = Path.Combine(TempPath, "~" & _key) & "\"
            Directory.CreateDirectory(_tmpPath)

            doc.Save(_tmpPath & _key & ".htm", Aspose.Words.SaveFormat.Html)

            Dim reader As StreamReader = New StreamReader(File.Open(_tmpPath & _key & ".htm", FileMode.Open, FileAccess.Read))
            Dim tmpHtml As String = reader.ReadToEnd()
            reader.Close()

            ' A greedy match from the first "<body" to the last "body>", so everything inside the
            ' body survives. A file with no body yields an empty string.
            tmpHtml = Regex.Match(tmpHtml, "(?si)<body.*body>(?-si)").ToString
            tmpHtml = Regex.Replace(tmpHtml, "(?si)(<body[^>]*>)|(</body>)(?-si)", "")
            If CleanUpHtml Then
                tmpHtml = Regex.Replace(tmpHtml, "(?si)(<span[^>]*>)|(</span>)(?-si)", "")
                ' Runs of two or more &nbsp; vanish completely, while a single one stays.
                tmpHtml = Regex.Replace(tmpHtml, "(?si)(&nbsp;){2,}(?-si)", "")
                ' Only unquoted class attributes inside a tag, such as class=Heading1, are
                ' removed. The lookahead requires a ">" before the next "<".
                tmpHtml = Regex.Replace(tmpHtml, "(?si)( class=\w+(?=([^<]*>)))(?-si)", "")
                tmpHtml = Regex.Replace(tmpHtml, "(?si)(font-family:.+?[;'])|(font-size:.+?[;'])(?-si)", "")

            End If


            ' Read before the loop, because this same object's fields are overwritten for each
            ' file stored below.
            Dim collId As Integer = Collection.EntryId

            Dim di As New DirectoryInfo(_tmpPath)
            For Each fi As FileInfo In di.GetFiles()
                If fi.Extension <> ".htm" Then
                    With Collection
                        .CollectionId = collId
                        .Created = Now
                        .Deleted = False
                        .Title = _key
                        .EntryType = Globals.GetFileType(PortalId, Path.GetExtension(fi.Name))
                        .FileSize = fi.Length
                        .OriginalFileName = fi.Name
                        .Remarks = ""
                        .Hidden = True
                    End With
                    If Not Services.Storage.StorageProvider.Instance(PortalId).StoreFile(Collection, _tmpPath & fi.Name, fi.Name, False) Then
                        Throw New Exception("Could Not Store File")
                    End If
                    Dim imageEntryId As Integer = Entities.Entries.EntriesController.AddEntry(Collection)
                    Dim link As String = DotNetNuke.Common.Globals.ResolveUrl("~/DesktopModules/Welnovel/DMX/API/Entries/Download") & "?EntryId=" & imageEntryId.ToString & "&PortalId=" & Collection.PortalId.ToString

                    ' Plain text replacement, so every occurrence of the file name in the HTML
                    ' becomes the link.
                    tmpHtml = tmpHtml.Replace(fi.Name, link)
                End If
            Next

            ' Truncate overwrites the saved HTML with the rewritten version.
            Dim writer As StreamWriter = New StreamWriter(File.Open(_tmpPath & _key & ".htm", FileMode.Truncate, FileAccess.Write))
            writer.Write(tmpHtml)
            writer.Close()

            With Collection
                .CollectionId = collId
                .Created = Now
                .Deleted = False
                .Title = _key
                .EntryType = "File.Htm"
                ' The size in bytes of the file written above.
                .FileSize = New FileInfo(_tmpPath & _key & ".htm").Length
                .OriginalFileName = IdentificationKey
                .Remarks = ""
                .Hidden = True
            End With
            If Not Services.Storage.StorageProvider.Instance(PortalId).StoreFile(Collection, _tmpPath & _key & ".htm", _key & ".htm", False) Then
                Throw New Exception("Could Not Store File")
            End If

            _entryId = Entities.Entries.EntriesController.AddEntry(Collection)

            ' The temp folder is removed on success, and by the catch on an exception. Entries
            ' already added remain.
            di.Delete(True)
        Catch ex As Exception
            _entryId = -1
            ' _tmpPath is still Nothing if the document failed to load, and Directory.Exists then
            ' returns False.
            If Directory.Exists(_tmpPath) Then Directory.Delete(_tmpPath, True)
        End Try
    End Sub


    Public ReadOnly Property EntryId() As Integer
        Get
            Return _entryId
        End Get
    End Property

End Class
