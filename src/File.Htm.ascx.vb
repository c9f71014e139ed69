' Shows a stored HTML file inline: its text is read from the portal's storage provider, passed
' through the portal security filter with scripting stripped, and added to the placeholder as raw
' markup.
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
Imports DotNetNuke.Security

Public Class File_Htm
    Inherits ViewerBase

    Public Overrides Sub LoadControls()
        Using objStream As New StreamReader(StorageProvider.Instance(PortalId).RetrieveFile(Me.RequestedEntry))
            Dim strContents As String = objStream.ReadToEnd
            ' Filtering has to happen before the literal is added, because the literal writes its
            ' text without encoding.
            strContents = New PortalSecurity().InputFilter(strContents, PortalSecurity.FilterFlag.NoScripting)
            plhContents.Controls.Add(New LiteralControl(strContents))
        End Using
    End Sub

End Class
