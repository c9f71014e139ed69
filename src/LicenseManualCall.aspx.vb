' Lets an administrator activate a license by hand. The form collects an account and invoice, or
' the fixed TRIAL invoice, and builds a server identifier and activation string from a License
' object. A pasted activation key is then parsed back into that License. Init captures the calling
' tab so the return button can go back to it. Load fills the inputs only on the first request but
' sets the control labels on every request. The key box and upload button start disabled and are
' enabled only after a server key is generated.
Imports DotNetNuke.Framework
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports Welnovel.DNN.Modules.DMX.DocView.Licensing

Imports Welnovel.DNN.Modules.DMX.Common

Public Partial Class LicenseManualCall
  Inherits PageBase

#Region " Declarations "

  ''' <summary>
  ''' Built lazily by the License property; each request gets a new page instance, so every postback
  ''' starts with this field empty.
  ''' </summary>
  Private _license As Licensing.License = Nothing
  ''' <summary>
  ''' Tab the return button navigates to; -1 is its starting value before Init reads TabId from the
  ''' request parameters.
  ''' </summary>
  Private _tabId As Integer = -1

#End Region

#Region " Properties "

  ''' <summary>
  ''' Never returns Nothing: an empty field, including one cleared through the setter, is replaced
  ''' by a new License on the next read.
  ''' </summary>
  Public Property License() As Licensing.License
    Get
      If _license Is Nothing Then
        _license = New Licensing.License()
      End If
      Return _license
    End Get
    Set(ByVal value As Licensing.License)
      _license = value
    End Set
  End Property

  Public ReadOnly Property LocalResourceFile() As String
    Get
      Return "DesktopModules/Welnovel/DMX/Admin/App_LocalResources/LicenseManualCall.aspx"
    End Get
  End Property

#End Region

  Private Sub LicenseManualCall_Init(sender As Object, e As EventArgs) Handles MyBase.Init

    With Me.Request.Params
      .ReadValue("TabId", _tabId)
    End With

  End Sub
  Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    If Not IsPostBack Then
      ' A TRIAL invoice locks both fields, leaving the account empty and the invoice fixed;
      ' chkTrialLicense_CheckedChanged applies the same two states when the box is toggled.
      If License.Invoice = "TRIAL" Then
        chkTrialLicense.Checked = True : txtAccount.Text = "" : txtInvoice.Text = "TRIAL" : txtAccount.Enabled = False : txtInvoice.Enabled = False
      Else
        txtAccount.Text = License.Email : txtInvoice.Text = License.Invoice : txtAccount.Enabled = True : txtInvoice.Enabled = True
      End If
      ' The key box and upload button stay disabled until cmdGenerateServerKey_Click has run.
      txtActivationKey.Enabled = False : cmdUpload.Enabled = False
    End If
    ' Labels are set on every request, postbacks included, unlike the input values above.
    lblHelp.Text = Localization.GetString("DirectEntry.Help", LocalResourceFile)

    plStatusT.Text = Localization.GetString("plStatus.Text", LocalResourceFile) : plStatusH.Text = Localization.GetString("plStatus.Help", LocalResourceFile)

    plTrialLicenseT.Text = Localization.GetString("plTrialLicense.Text", LocalResourceFile) : plTrialLicenseH.Text = Localization.GetString("plTrialLicense.Help", LocalResourceFile)
    plAccountT.Text = Localization.GetString("plAccount.Text", LocalResourceFile) : plAccountH.Text = Localization.GetString("plAccount.Help", LocalResourceFile)
    plInvoiceT.Text = Localization.GetString("plInvoice.Text", LocalResourceFile) : plInvoiceH.Text = Localization.GetString("plInvoice.Help", LocalResourceFile)
    cmdGenerateServerKey.Text = Localization.GetString("cmdGenerateServerKey", LocalResourceFile)
    plServerIdT.Text = Localization.GetString("plServerId.Text", LocalResourceFile) : plServerIdH.Text = Localization.GetString("plServerId.Help", LocalResourceFile)
    plActivationKeyT.Text = Localization.GetString("plActivationKey.Text", LocalResourceFile) : plActivationKeyH.Text = Localization.GetString("plActivationKey.Help", LocalResourceFile)
    cmdUpload.Text = Localization.GetString("cmdUpload", LocalResourceFile)
    cmdReturn.Text = Localization.GetString("cmdReturn", LocalResourceFile)

  End Sub

  Private Sub chkTrialLicense_CheckedChanged(sender As Object, e As EventArgs) Handles chkTrialLicense.CheckedChanged
    If chkTrialLicense.Checked Then
      txtAccount.Text = "" : txtInvoice.Text = "TRIAL" : txtAccount.Enabled = False : txtInvoice.Enabled = False
    Else
      txtAccount.Text = License.Email : txtInvoice.Text = License.Invoice : txtAccount.Enabled = True : txtInvoice.Enabled = True
    End If

  End Sub

  Private Sub cmdReturn_Click(sender As Object, e As EventArgs) Handles cmdReturn.Click
    ' Passing False lets the request finish instead of aborting the thread.
    Response.Redirect(DotNetNuke.Common.Globals.NavigateURL(_tabId), False)
  End Sub

  Private Sub cmdGenerateServerKey_Click(sender As Object, e As EventArgs) Handles cmdGenerateServerKey.Click

    ' Account and invoice are copied into License before encrypting, so the server identifier and
    ' activation string reflect the current inputs.
    License.Email = txtAccount.Text.Trim
    License.Invoice = txtInvoice.Text.Trim
    txtServerId.Text = License.ToEncryptedString
    txtActivationKey.Text = License.ActivationString
    txtActivationKey.Enabled = True
    cmdUpload.Enabled = True

  End Sub

  Private Sub cmdUpload_Click(sender As Object, e As EventArgs) Handles cmdUpload.Click
    ' Disabled before parsing, so after either success or an error a new server key must be
    ' generated before another upload.
    txtActivationKey.Enabled = False : cmdUpload.Enabled = False
    Try
      License.Email = txtAccount.Text.Trim
      License.Invoice = txtInvoice.Text.Trim
      Dim KeyStr As String = txtActivationKey.Text.Trim
      Dim Key As String = ""
      Licensing.LicenseController.ParseKeyIntoLicense(License, Key, KeyStr)
      ' CRLF becomes <br /> so multi-line text shows as separate lines in the label.
      lblReport.Text = Key.Replace(vbCrLf, "<br />")

    Catch ex As Exception
      ' Failures are shown in the label rather than rethrown.
      lblReport.Text = "ERROR: " & ex.Message

    End Try

  End Sub
End Class
