' Hosts an AJAX document viewer. A normal page load only registers client script, module styles
' and the loading template, and content then arrives through callbacks. The details callback maps
' an "ent<id>" parameter to an entry, checks view rights, and writes into the callback output the
' Header viewer followed by the viewer named after the entry type. The feedback callback mails
' selected entries to the current user and writes the outcome as a paragraph.
Imports System.Web.Caching
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Services.Navigation
Imports DotNetNuke.Common.Utilities
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.IO
Imports System.Text
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI.Utilities
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Services.Search
Imports Welnovel.DNN.Modules.DMX.Entities.Portals
Imports System.Web
Imports ComponentArt.Web.UI

Partial Class ViewDocAjax
    Inherits ModuleBase

#Region " Private Members "
#End Region

#Region " Event Handlers "

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
    End Sub

    ''' <summary>
    ''' Callback requests skip this setup because their output goes straight into the callback
    ''' response.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not (DetailsCallBack.IsCallback Or CommandCallBack.IsCallback) Then

            If Not DotNetNuke.UI.Utilities.ClientAPI.ClientAPIDisabled Then
                DotNetNuke.UI.Utilities.ClientAPI.RegisterClientReference(Page, DotNetNuke.UI.Utilities.ClientAPI.ClientNamespaceReferences.dnn)
                DotNetNuke.UI.Utilities.DNNClientAPI.AddBodyOnloadEventHandler(Page, "loadFirst();")
            End If

            Utilities.AddModuleCss(Me.Page)
            Me.DetailsCallBack.LoadingPanelClientTemplate = Utilities.GetLoadingPanelClientTemplate(AppPath)

        End If
    End Sub

#End Region

    Public Sub DetailsCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs)
        Try

            ' Strips the "ent" prefix, so "ent42" gives 42; the implicit string-to-Integer
            ' conversion throws on non-numeric text, which the Catch reports. Id 0 selects the
            ' root entry.
            Dim ID As Integer = e.Parameter.Replace("ent", "")
            Dim objEntry As EntryInfo = Nothing
            If ID = 0 Then
                objEntry = EntriesController.GetRootEntry(Me.PortalId)
            Else
                objEntry = EntriesController.GetEntry(Me.PortalId, ID, "", True, True)
            End If

            ' Only positive ids are checked, so the root entry is shown without a view check.
            If ID > 0 And Not objEntry.CanView(UserId) Then
                e.Output.Write(Localization.GetString("NoAccess", Globals.glbResourceFile))
                Return
            End If

            Dim sHeaderFile As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/Header.ascx")
            Dim headerControl As ViewerBase = LoadControl(sHeaderFile)
            headerControl.RequestedEntry = objEntry
            headerControl.ModuleConfiguration = ModuleConfiguration
            headerControl.CacheTime = Settings.CacheTime
            ' These controls are never added to the page's control tree, so their children are
            ' built explicitly before rendering into the callback output.
            headerControl.CreateChildControls()
            headerControl.RenderControl(e.Output)

            ' The viewer file is named after the entry type, so "File.Text" loads File.Text.ascx;
            ' types without a file on disk fall back to File.Unknown.ascx.
            Dim sViewerFile As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/" + objEntry.EntryType + ".ascx")
            If Not IO.File.Exists(Server.MapPath(sViewerFile)) Then
                sViewerFile = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/File.Unknown.ascx")
            End If
            Dim detailsControl As ViewerBase = LoadControl(sViewerFile)
            With detailsControl
                .RequestedEntry = objEntry
                .ModuleConfiguration = ModuleConfiguration
                .CacheTime = Settings.CacheTime
                ' Resources follow the viewer's file name, so File.Text.ascx uses File.Text, and
                ' they are set before CreateChildControls so they resolve while children are
                ' built.
                .LocalResourceFile = .TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory _
                                     & "/" & IO.Path.GetFileNameWithoutExtension(sViewerFile)
                .UsingAjax = True
                .CreateChildControls()
            End With
            detailsControl.RenderControl(e.Output)
        Catch ex As Exception
            e.Output.Write(Server.HtmlEncode(ex.Message))
            DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
        End Try
    End Sub

    Private Sub CommandCallBack_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles CommandCallBack.Callback
        Dim sCommand As String = e.Parameter
        Dim sNodes As String = e.Parameters(1)
        Select Case sCommand.ToLower
            Case "bla"
        End Select
    End Sub

    ''' <summary>
    ''' Commands match case-insensitively, and unrecognized ones write nothing. e.Parameters(1)
    ''' carries the node list, so the client must send at least two parameters.
    ''' </summary>
    Private Sub CommandWithFeedbackCallback_Callback(ByVal sender As Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles CommandWithFeedbackCallback.Callback
        Dim sCommand As String = e.Parameter
        Dim sNodes As String = e.Parameters(1)

        Select Case sCommand.ToLower
            Case "mailme"
                Try
                    Dim strResult As String = EntryUtils.MailEntries(PortalId, sNodes, UserInfo, UserInfo)
                    Dim objParagraph As New HtmlControls.HtmlGenericControl("p")
                    ' An empty MailEntries result means success and shows the localized
                    ' confirmation with the user's email; any other text is shown as given.
                    If strResult = "" Then
                        objParagraph.InnerText = String.Format(Localization.GetString("MailMeSent", LocalResourceFile), UserInfo.Email)
                    Else
                        objParagraph.InnerText = strResult
                    End If
                    objParagraph.RenderControl(e.Output)
                Catch ex As Exception
                    Dim objParagraph As New HtmlControls.HtmlGenericControl("p")
                    ' Decoding first keeps entities in the resource text from being encoded twice,
                    ' since InnerText encodes when it is rendered.
                    objParagraph.InnerText = Server.HtmlDecode(String.Format(Localization.GetString("Error", LocalResourceFile), ex.Message))
                    objParagraph.RenderControl(e.Output)
                    DotNetNuke.Services.Exceptions.Exceptions.LogException(ex)
                End Try
        End Select
    End Sub

End Class
