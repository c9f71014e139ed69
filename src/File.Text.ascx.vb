' Shows a stored plain-text file: its content is read from the storage provider, HTML-encoded and
' given line breaks before being added to the placeholder as markup.
Imports System.IO
Imports System
Imports System.IO.Path
Imports System.Web.UI
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Services.Navigation
Imports Welnovel.DNN.Modules.DMX.Entities
Imports Welnovel.DNN.Modules.DMX.Services.Storage
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities

Public Class File_Text
    Inherits ViewerBase

    Public Overrides Sub LoadControls()
        Using objStream As New StreamReader(StorageProvider.Instance(PortalId).RetrieveFile(Me.RequestedEntry))
            Dim strContents As String = objStream.ReadToEnd
            ' Encoding comes before the replacement so the inserted <br /> tags are not escaped;
            ' only CR LF pairs (vbNewLine) become breaks.
            strContents = Server.HtmlEncode(strContents)
            strContents = strContents.Replace(vbNewLine, "<br />")
            plhContents.Controls.Add(New LiteralControl(strContents))
        End Using
    End Sub

End Class
