' Loads and saves this module's display settings through a Common.ModuleSettings object fetched by
' portal and module id. LoadSettings fills the controls only on the first request, including a
' drop-down of add-on .ascx files found on disk. UpdateSettings reads the same controls back onto
' a newly fetched settings object and persists it with SaveSettings. Both routines pass any
' exception to the module exception handler.
Imports System.IO
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

Imports Welnovel.DNN.Modules.DMX.DocView.Common

Partial Class Settings
    Inherits ModuleSettingsBase

    Public Overrides Sub LoadSettings()
        Try

            ' Filling the controls only on the first request keeps posted values from being
            ' overwritten before UpdateSettings reads them.
            If (Page.IsPostBack = False) Then

                Dim sets As Common.ModuleSettings = Common.ModuleSettings.GetModuleSettings(PortalId, ModuleId)

                ' A RootId below zero is not applied, so the file selector keeps its own default
                ' selection.
                If sets.RootId > -1 Then FileSelect.SelectedEntryId = sets.RootId

                FileSelect.EntryTypes = ""
                FileSelect.DataBind()

                'get available modules
                Me.ddControlToLoad.Items.Clear()
                Dim di As New DirectoryInfo(Me.Server.MapPath("~/DesktopModules/Welnovel/DMX/Addons/DocView"))

                For Each fi In di.GetFiles("*.ascx")
                    Dim ctlstr = fi.Name.ToLower
                    Select Case ctlstr
                        ' These four controls are left out of the list. Every other .ascx file
                        ' becomes an item whose value is its lower-cased path, so "Grid.ascx"
                        ' gives "welnovel/dmx/addons/docview/grid.ascx".
                        Case "license.ascx", "dispatch.ascx", "settings.ascx", "viewcollection.ascx"
                            Exit Select
                        Case Else
                            Me.ddControlToLoad.Items.Add(New ListItem(fi.Name, "welnovel/dmx/addons/docview/" & fi.Name.ToLower))
                    End Select
                Next

                With ddControlToLoad
                    ' The empty-valued entry goes first, so a stored ControlToLoad of "" selects
                    ' it.
                    .Items.Insert(0, New ListItem(Localization.GetString("Default", LocalResourceFile), ""))
                    Try
                        ' If no item matches the stored value, FindByValue returns Nothing and the
                        ' exception is swallowed, so no item is explicitly selected.
                        .Items.FindByValue(sets.ControlToLoad.ToLower).Selected = True
                    Catch ex As Exception
                    End Try
                End With

                With sets

                    txtCacheTime.Text = .CacheTime.ToString
                    txtMaxHeight.Text = .MaxHeight.ToString
                    txtMaxWidth.Text = .MaxWidth.ToString

                    ctlCategories.SelectedCategories = .Categories
                    chkInclusive.Checked = .Inclusive
                    chkShowAllFolders.Checked = .ShowAllFolders
                End With

            End If
        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Public Overrides Sub UpdateSettings()
        Try

            Dim sets As Common.ModuleSettings = Common.ModuleSettings.GetModuleSettings(PortalId, ModuleId)

            With sets
                .RootId = FileSelect.SelectedEntryId

                .ControlToLoad = ddControlToLoad.SelectedValue
                ' Empty or non-numeric text makes Integer.Parse throw, which jumps to the Catch
                ' before SaveSettings runs.
                .CacheTime = Integer.Parse(txtCacheTime.Text)
                .MaxHeight = Integer.Parse(txtMaxHeight.Text)
                .MaxWidth = Integer.Parse(txtMaxWidth.Text)

                .Categories = ctlCategories.SelectedCategories
                .Inclusive = chkInclusive.Checked
                .ShowAllFolders = chkShowAllFolders.Checked
                .SaveSettings()
            End With

        Catch exc As Exception
            Exceptions.ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

End Class
