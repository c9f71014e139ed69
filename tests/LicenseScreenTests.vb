Imports Xunit

''' <summary>The License action and screen, the manual activation page and the licence notice.</summary>
Public Class LicenseScreenTests
  ''' <summary>
  ''' Screen opens module 1 with the License control; Manual is the separate activation page on the
  ''' same tab.
  ''' </summary>
  Private Const Screen As String = "/Default.aspx?tabid=1&mid=1&ctl=License"
  Private Const Manual As String = "/DesktopModules/Welnovel/DMX/Addons/DocView/LicenseManualCall.aspx?tabid=1"

  <Fact>
  Public Sub LicenseActionAndScreenAreForTheHostOnly()
    Dim host As New Site("host")
    ' The host gets the action and the account form, and an admin gets neither. The host page
    ' checks the admin role only for Settings, so the refusal for License does not come from that
    ' check.
    Assert.Contains("<a class=""ModuleAction"" href=""/Default.aspx?tabid=1&amp;ctl=License&amp;mid=1"">License</a>", host.Html("/Default.aspx?tabid=1"))
    Assert.Contains("id=""License_txtAccount""", host.Html(Screen))
    Dim admin As New Site("admin")
    Assert.DoesNotContain(">License</a>", admin.Html("/Default.aspx?tabid=1"))
    Assert.Contains("Access denied", admin.Html(Screen))
    Assert.DoesNotContain("License_txtAccount", admin.Html(Screen))
  End Sub

  <Fact>
  Public Sub TrialBoxSwapsTheAccountFieldsForTheTrialRequest()
    Dim host As New Site("host")
    Dim page As String = host.Html(Screen)
    Assert.Contains("id=""License_pnlRegularLicenseRequest""", page)
    ' __EVENTTARGET names the checkbox as the postback source, as its auto postback would, so the
    ' panels swap on the round trip.
    Dim trial As String = host.Post(Screen, page, {"__EVENTTARGET", "License$chkTrialLicense"}, {"License$chkTrialLicense", "on"}).Content.ReadAsStringAsync().Result
    Assert.DoesNotContain("License_tblAccount", trial)
    Assert.Contains("id=""License_pnlTrialLicenseRequest""", trial)
    ' Nothing leaves the box unchecked, which swaps back to the account table.
    Dim regular As String = host.Post(Screen, trial, {"__EVENTTARGET", "License$chkTrialLicense"}, {"License$chkTrialLicense", Nothing}).Content.ReadAsStringAsync().Result
    Assert.Contains("id=""License_tblAccount""", regular)
    Assert.DoesNotContain("License_pnlTrialLicenseRequest", regular)
  End Sub

  <Fact>
  Public Sub ActivationRequestsShowTheServersRefusal()
    Dim host As New Site("host")
    ' The callback takes the command, then the account and the invoice. The server's refusal comes
    ' back as text, and missing arguments give an ERROR: line.
    Assert.Equal("REFUSED: this licence server issues no activation keys (DMX).", host.Callback(Screen, "cbCommand", "requestactivationwebservice", "me@example.test", "42"))
    Assert.Equal("REFUSED: no licence key can be issued for DMX here.", host.Callback(Screen, "cbCommand", "requestactivationweb", "me@example.test", "42"))
    Assert.StartsWith("ERROR: ", host.Callback(Screen, "cbCommand", "requestactivationweb"))
  End Sub

  <Fact>
  Public Sub ManualAndReturnLeaveTheScreen()
    Dim host As New Site("host")
    ' Each command answers with a redirect, and the test reads its Location header.
    Assert.Equal("/DesktopModules/Welnovel/DMX/Addons/DocView/LicenseManualCall.aspx?tabid=1", host.Post(Screen, host.Html(Screen), {"License$cmdManual", "Manual"}).Headers.Location.OriginalString)
    Assert.Equal("/Default.aspx?tabid=1", host.Post(Screen, host.Html(Screen), {"__EVENTTARGET", "License$cmdReturn"}).Headers.Location.OriginalString)
    Assert.Equal("/Default.aspx?tabid=1", host.Post(Manual, host.Html(Manual), {"__EVENTTARGET", "cmdReturn"}).Headers.Location.OriginalString)
  End Sub

  <Fact>
  Public Sub ManualPageGeneratesTheServerKeyAndReportsAnUploadedKey()
    Dim host As New Site("host")
    Assert.Contains("<span id=""plAccountT"" class=""SubHead"">Account</span>", host.Html(Manual))
    Dim upload As Func(Of String, String) =
      Function(key)
        Dim generated As String = host.Post(Manual, host.Html(Manual), {"cmdGenerateServerKey", "Generate server key"}, {"txtAccount", "me@example.test"}, {"txtInvoice", "42"}).Content.ReadAsStringAsync().Result
        ' Generating fills in a server id of at least 256 upper-case hex digits and a key template
        ' of four bracketed parts, the last of which, the signature, is empty.
        Assert.Matches("name=""txtServerId"" id=""txtServerId"">\s*[0-9A-F]{256,}</textarea>", generated)
        Assert.Matches("name=""txtActivationKey"" id=""txtActivationKey"">\s*\[[^\]]+\]\[[^\]]+\]\[50\]\[\]</textarea>", generated)
        Dim page As String = host.Post(Manual, generated, {"cmdUpload", "Upload"}, {"txtActivationKey", key}).Content.ReadAsStringAsync().Result
        ' After an upload the button is disabled, and the report span is returned for checking.
        Assert.Contains("name=""cmdUpload"" value=""Upload"" disabled=""disabled""", page)
        Return Text.RegularExpressions.Regex.Match(page, "<span id=""lblReport"">(.*?)</span>").Groups(1).Value
      End Function
    ' A signature that is not base64 makes ParseKeyIntoLicense throw, as LicenseTests shows; this
    ' page reports it as an ERROR: line instead.
    Assert.StartsWith("ERROR: ", upload("[2030-01-01][2031-01-01][5][not base64!]"))
    ' A well-formed key shows its parts as lines separated by <br />, ending with the check and
    ' the save.
    Assert.Contains("<br />Max Portals: 5<br />Activation Key: AAAA<br />Activation key checks out<br />License saved to disk<br />", upload("[2099-01-01][2099-06-01][5][AAAA]"))
  End Sub

  <Fact>
  Public Sub LocalUnactivatedSiteShowsTheUnlicensedNotice()
    ' An anonymous, unactivated local site closes a div with the unlicensed notice.
    Assert.Matches("UNLICENSED VERSION</p>\s*</div>", New Site().Html("/Default.aspx?tabid=1"))
  End Sub
End Class
