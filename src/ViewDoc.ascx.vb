' Shows one entry as the whole module content: breadcrumbs, a header, and a viewer chosen by the
' entry's type. The entry comes from the EntryId request parameter, with the module's configured
' root as the fallback. Any failure hides the header and breadcrumbs and passes the exception to
' DotNetNuke's module load error handling.
Option Strict On
Option Explicit On

Imports Welnovel.DNN.Modules.DMX.Entities.Entries
Imports Welnovel.DNN.Modules.DMX.Common
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.Security
Imports DotNetNuke.Services.Cache

Public Class ViewDoc

    Inherits ModuleBase

#Region " Event Handlers "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim entryId As Integer = -1
            ' Determine if a valid entry is specified in request params
            With Request.Params
                .ReadValue("EntryId", entryId)
            End With
            ' A value still at -1 means no EntryId was read, so the configured root id is used; a
            ' root id of 0 then loads the portal's root entry.
            If entryId = -1 Then entryId = Settings.RootId
            Dim entry As EntryInfo = Nothing
            If entryId = 0 Then
                entry = EntriesController.GetRootEntry(PortalId)
            Else
                entry = EntriesController.GetEntry(PortalId, entryId, "", True, True)
            End If
            ' Only positive ids are checked for view rights, so the root entry loaded for id 0 is
            ' shown without a CanView check.
            If entryId > 0 And Not entry.CanView(UserId) Then
                ctlHeader.Visible = False
                ctlBreadCrumbs.Visible = False
                plhContents.Controls.Add(New LiteralControl(Localization.GetString("NoAccess", Globals.glbResourceFile)))
                Exit Sub
            End If

            With ctlBreadCrumbs
                .PortalId = PortalId
                .TabId = TabId
                .RootId = Settings.RootId
                .Entry = entry
            End With

            ' Display requested entry header
            With ctlHeader
                .RequestedEntry = entry
                .ModuleConfiguration = ModuleConfiguration
                .CacheTime = Settings.CacheTime
                .CreateChildControls()
            End With

            ' Display requested entry contents
            Dim ctlPath As String = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/" & entry.EntryType & ".ascx")
            ' Entry types with no matching viewer file fall back to File.Unknown.ascx.
            If Not File.Exists(Server.MapPath(ctlPath)) Then ctlPath = ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/Viewers/File.Unknown.ascx")
            ' CType throws if the viewer does not inherit ViewerBase. Like any failure here it is
            ' logged and shown in place of the module's content.
            Dim ctl As ViewerBase = CType(LoadControl(ctlPath), ViewerBase)
            With ctl
                .RequestedEntry = entry
                .ModuleConfiguration = ModuleConfiguration
                .CacheTime = Settings.CacheTime
                .LocalResourceFile =
                    .TemplateSourceDirectory & "/" & Localization.LocalResourceDirectory & "/" & Path.GetFileNameWithoutExtension(ctlPath)
                .CreateChildControls()
            End With
            plhContents.Controls.Add(ctl)

        Catch exc As Exception    'Module failed to load
            ' Hiding these keeps a partly configured header or breadcrumb trail from showing next
            ' to the error message.
            ctlHeader.Visible = False
            ctlBreadCrumbs.Visible = False
            DotNetNuke.Services.Exceptions.Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub
#End Region

End Class
