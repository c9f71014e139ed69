' Shows a stored XML file as readable source: the text is read from the storage provider and
' HTML-encoded before being added to the placeholder, so tags appear as text and the browser does
' not parse them as markup.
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

Public Class File_Xml
    Inherits ViewerBase

    Public Overrides Sub LoadControls()
        Using objStream As New StreamReader(StorageProvider.Instance(PortalId).RetrieveFile(Me.RequestedEntry))
            Dim strContents As String = objStream.ReadToEnd
            plhContents.Controls.Add(New LiteralControl(Server.HtmlEncode(strContents)))
        End Using
    End Sub

End Class
