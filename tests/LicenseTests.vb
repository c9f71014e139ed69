Imports Xunit
Imports Welnovel.DNN.Modules.DMX.DocView.Licensing

''' <summary>LicenseController.ParseKeyIntoLicense and License.Revalidate.</summary>
Public Class LicenseTests
  Implements IDisposable

  Private ReadOnly db As New TestDatabase

  Public Sub Dispose() Implements IDisposable.Dispose
    db.Dispose()
  End Sub

  ''' <summary>
  ''' ParseKeyIntoLicense writes its outcome into report through the argument, and the helper hands
  ''' that back.
  ''' </summary>
  Private Shared Function Parse(key As String, lic As Licensing.License) As String
    Dim report As String = ""
    LicenseController.ParseKeyIntoLicense(lic, report, key)
    Return report
  End Function

  <Fact>
  Public Sub TextWithoutBracketIsEchoedAndLeavesTheLicence()
    Dim lic As New Licensing.License
    Dim expires As String = lic.Expires
    ' Text with no bracket is copied to the report as it stands, and the licence keeps its expiry.
    Assert.Equal("REFUSED: no key", Parse("REFUSED: no key", lic))
    Assert.Equal(expires, lic.Expires)
  End Sub

  <Fact>
  Public Sub MalformedKeyNamesThePartThatFailed()
    ' Each malformed key stops at the first part that cannot be read, and the message names that
    ' part.
    Assert.Equal("Service date could not be parsed", Parse("[2030-01-01", New Licensing.License))
    Assert.Equal("Portals could not be parsed", Parse("[2030-01-01][2031-01-01][many][x]", New Licensing.License))
    Assert.Equal("Could not find singature", Parse("[2030-01-01][2031-01-01][5", New Licensing.License))
  End Sub

  <Fact>
  Public Sub SignatureThatIsNotBase64Throws()
    ' The decoding of the signature is not caught, so its FormatException reaches the caller.
    Assert.Throws(Of FormatException)(Function() Parse("[2030-01-01][2031-01-01][5][not base64!]", New Licensing.License))
  End Sub

  <Fact>
  Public Sub WellFormedKeyWhoseSignatureFailsIsReportedAndNotStored()
    Dim lic As New Licensing.License
    Dim report As String = Parse("[2099-01-01][2099-06-01][5][AAAA]", lic)
    ' The expiry is written in the current culture's long date format, so the expected text is
    ' built the same way.
    Assert.StartsWith("Expires: " & New Date(2099, 1, 1).ToString("D") & vbCrLf & "Service Until: ", report)
    Assert.Contains("Max Portals: 5" & vbCrLf & "Activation Key: AAAA" & vbCrLf & "Activation key fails to checks out", report)
    Assert.False(lic.Activated)
    Assert.False(lic.IsValid)
    ' A failed signature leaves the licence unactivated and stores no signature setting.
    Assert.Null(DotNetNuke.Data.SqliteHelper.ExecuteScalar("SELECT SettingValue FROM DMX_Settings WHERE SettingName='DocViewLicenseSignature'"))
  End Sub

  <Fact>
  Public Sub RevalidateFlagsExpiryAndTooManyPortals()
    Dim lic As New Licensing.License With {.Expires = "2001-01-01", .MaxPortals = 1}
    db.Run("INSERT INTO DMX_Extensions VALUES (1, 'File.Text', 'txt', 0)")
    ' With the 2001 expiry and the one-portal limit, Revalidate flags the licence as expired,
    ' temporary and over its portals. Status then omits the expiry line.
    lic.Revalidate()
    Assert.True(lic.Expired)
    Assert.True(lic.TemporaryLicense)
    Assert.True(lic.PortalsExceeded)
    Assert.Contains("Activated: No<br />", lic.Status())
    Assert.DoesNotContain("Expires:", lic.Status())
  End Sub
End Class
