' Picks and loads the module's view control during Init. It uses the ControlToLoad setting if one
' is set, and otherwise the collection or document viewer chosen by IsCollection. The path is
' taken relative to /DesktopModules/ under the application path.
Imports DotNetNuke.Common
Imports System.IO

Public Class Dispatch
    Inherits ModuleBase

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        Dim BasePath As String = DotNetNuke.Common.Globals.ApplicationPath & "/DesktopModules/"
        Dim CtlToLoad As String = ""
        If Settings.ControlToLoad <> "" Then
            CtlToLoad = Settings.ControlToLoad
        Else
            If Settings.IsCollection Then
                CtlToLoad = "Welnovel/DMX/Addons/DocView/ViewCollection.ascx"
            Else
                CtlToLoad = "Welnovel/DMX/Addons/DocView/ViewDoc.ascx"
            End If
        End If
        Dim ctl As ModuleBase = LoadControl(BasePath & CtlToLoad)
        ctl.Settings = Me.Settings
        ctl.User = User
        ctl.Query = Query
        ctl.ModuleConfiguration = ModuleConfiguration
        ' The ID is the file name without its extension, for example "ViewDoc", so it stays the
        ' same between requests.
        ctl.ID = Path.GetFileNameWithoutExtension(CtlToLoad)
        Controls.Add(ctl)
    End Sub

End Class
