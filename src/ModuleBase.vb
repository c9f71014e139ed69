Imports DotNetNuke.Entities.Modules.Actions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Common
Imports System.Web.UI

''' <summary>
''' A base class for module controls that loads the module's settings on demand, adds a host-only
''' License action to the module menu, and writes license notices after the normal output. Settings
''' are fetched for the control's PortalId and ModuleId, and the setter replaces the cached copy.
''' Render writes the base output first. Then, for one control type only, it reads the current
''' license and writes at most one group of notices, picked by the first matching condition in
''' order.
''' </summary>
Public MustInherit Class ModuleBase
  Inherits Welnovel.DNN.Modules.DMX.UI.ModuleBase
  Implements DotNetNuke.Entities.Modules.IActionable

  ''' <summary>
  ''' Cached settings: Nothing until Settings is first read or assigned.
  ''' </summary>
  Private _modSettings As Common.ModuleSettings

  Protected Sub New()
    MyBase.New()
  End Sub

  ''' <summary>
  ''' Loaded on first use and then kept for the life of this control unless replaced.
  ''' </summary>
  Public Property Settings As Common.ModuleSettings
    Get
      ' Assigning Nothing through the setter makes the next read load the settings again.
      If _modSettings Is Nothing Then
        _modSettings = Common.ModuleSettings.GetModuleSettings(PortalId, ModuleId)
      End If
      Return _modSettings
    End Get
    Set(value As Common.ModuleSettings)
      _modSettings = value
    End Set
  End Property

#Region "IActionable Members"

  Public ReadOnly Property ModuleActions() As DotNetNuke.Entities.Modules.Actions.ModuleActionCollection Implements DotNetNuke.Entities.Modules.IActionable.ModuleActions
    Get
      ' A new collection is built on every read, so GetNextActionID is called again each time.
      Dim Actions As New ModuleActionCollection

      ' Only host-level users get the License menu item.
      Actions.Add(GetNextActionID, Localization.GetString("License", Globals.glbResourceFile), "License", "", ResolveUrl("~/DesktopModules/Welnovel/DMX/images/16/box_software.png"), EditUrl("License"), False, DotNetNuke.Security.SecurityAccessLevel.Host, True, False)
      Return Actions
    End Get
  End Property

#End Region

  Protected Overrides Sub Render(output As HtmlTextWriter)
    ' The base output comes first so any notice appears below the module's own markup.
    MyBase.Render(output)

    ' Notices are written only under the dispatch control, matched by its compiled ASP.NET type
    ' name.
    If Me.GetType().ToString.ToLower = "asp.desktopmodules_welnovel_dmx_addons_docview_dispatch_ascx" Then
      ' The current license is fetched on every render of the dispatch control.
      Dim License As Licensing.License = Licensing.LicenseController.GetCurrentLicense()
      ' Checked first, so a local unactivated site shows only the unlicensed notice.
      If License.IsLocalHost AndAlso Not License.Activated Then
        output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">UNLICENSED VERSION</p>")
      ElseIf License.IsValid And License.ServiceExceeded And User.IsInGodMode Then
        output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">" & License.StatusMessage & "</p>")
      ElseIf License.TemporaryLicense Then
        ' CInt rounds to the nearest even integer at .5, so 13.6 days gives 14 and no warning,
        ' and -0.4 gives 0, not yet expired.
        Dim intDays As Integer = CInt(License.ExpiresDate.Subtract(Now).TotalDays)
        ' Example: an expiry 2.6 days ago gives -2.6, CInt makes it -3, and the expired notice is
        ' written for every user.
        If intDays < 0 Then
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">The (temporary) license for Document Exchange Document Viewer has expired.</p>")
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Go to <a href=""http://www.vendor.example/Clients/MyLicenses/tabid/132/Default.aspx"">your licenses page on www.vendor.example</a> to check the status of your licenses and to renew this license. Log in using the account you received when you first bought this product. If you have any questions contact us on <a href=""mailto:info@vendor.example"">info@vendor.example</a>.</p>")
        ElseIf intDays < 14 AndAlso User.IsInGodMode Then
          ' Reached for 0 to 13 days, and only for god-mode users. Another user with a trial
          ' license, or anyone at 14 days or more, falls through to the trial check.
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">The (temporary) license for Document Exchange Document Viewer expires in " & intDays.ToString & " days.</p>")
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Go to <a href=""http://www.vendor.example/Clients/MyLicenses/tabid/132/Default.aspx"">your licenses page on www.vendor.example</a> to check the status of your licenses and to renew this license. Log in using the account you received when you first bought this product. If you have any questions contact us on <a href=""mailto:info@vendor.example"">info@vendor.example</a>.</p>")
        ElseIf License.IsTrialLicense Then
          ' The trial notice is only reachable inside the temporary-license branch, so a trial
          ' license that is not temporary shows nothing here.
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">TRIAL VERSION</p>")
          output.WriteLine("<p class=""Normal"" style=""width:100%;text-align:center"">Visit <a href=""http://www.vendor.example/Buy/tabid/170/Default.aspx"">www.vendor.example</a> to buy a license for this product. If you have any questions contact us on <a href=""mailto:info@vendor.example"">info@vendor.example</a>.</p>")
        End If
      End If
    End If
  End Sub
End Class ' Class ModuleBase
