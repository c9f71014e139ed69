' Host-level admin panel for getting an activation key for the module's license. A
' Licensing.License is kept in TempLicense and carried across postbacks by writing it into view
' state as XML. The trial checkbox switches between the trial and regular request panels. A
' ComponentArt callback then asks for the key, either from a web service or by posting to a web
' page, and parses the reply into TempLicense. Any messages are returned as HTML.
#Region " Namespaces "

Imports System
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Net.Mail

Imports DotNetNuke.Common
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Entities
Imports Welnovel.DNN.Modules.DMX
Imports Welnovel.DNN.Modules.DMX.Framework
Imports Welnovel.DNN.Modules.DMX.Common
Imports Welnovel.DNN.Modules.DMX.Security
Imports Welnovel.DNN.Modules.DMX.UI
Imports Welnovel.DNN.Modules.DMX.Utils

Imports Welnovel.DNN.Modules.DMX.DocView.Licensing
#End Region


Public Class License
    Inherits AdminPanel

#Region " Declarations "
    Protected WithEvents chkTrialLicense As CheckBox
    Protected WithEvents tblAccount As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents txtAccount As TextBox
    Protected WithEvents txtInvoice As TextBox
    Protected WithEvents lblCheckLicense As Label
    Protected WithEvents cmdManual As Button
    Protected WithEvents pnlTrialLicenseRequest As Panel
    Protected WithEvents pnlRegularLicenseRequest As Panel

    Protected WithEvents cbCommand As ComponentArt.Web.UI.CallBack
    Protected WithEvents cmdReturn As LinkButton

    ' Unit headers
    Protected WithEvents plTrialLicense As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plAccount As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plInvoice As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plServerId As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plActivationKey As DotNetNuke.UI.UserControls.LabelControl
    Protected WithEvents plStatus As DotNetNuke.UI.UserControls.LabelControl

    ''' <summary>
    ''' Backing field for TempLicense; SaveViewState writes it out and LoadViewState rebuilds it.
    ''' </summary>
    Private _tempLicense As Licensing.License = Nothing

#End Region

#Region " Properties "

    Public Overrides Overloads ReadOnly Property RequiredPermission() As String
        Get
            Return "HOST"
        End Get
    End Property

    Friend Property TempLicense() As Licensing.License
        Get
            ' A blank License is created only on the first request; on a postback the getter
            ' returns whatever LoadViewState restored, without creating one.
            If Not IsPostBack AndAlso _tempLicense Is Nothing Then
                _tempLicense = New Licensing.License
            End If
            Return _tempLicense
        End Get
        Set(ByVal Value As Licensing.License)
            _tempLicense = Value
        End Set
    End Property

#End Region

#Region " Event Handlers "

    ''' <summary>
    ''' This control handles all the initialization
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">An EventArgs object that contains the event data.</param>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Runs only for the first render, not for postbacks or callbacks, so it does not overwrite
        ' what the user has typed.
        If Not IsPostBack AndAlso Not cbCommand.IsCallback Then
            ' An invoice of "TRIAL" marks a trial license: the account table is hidden and the
            ' trial panel is shown instead of the regular one.
            If TempLicense.Invoice = "TRIAL" Then
                chkTrialLicense.Checked = True
                tblAccount.Visible = False
                pnlTrialLicenseRequest.Visible = True
                pnlRegularLicenseRequest.Visible = False
            Else
                txtAccount.Text = TempLicense.Email
                txtInvoice.Text = TempLicense.Invoice
                tblAccount.Visible = True
                pnlTrialLicenseRequest.Visible = False
                pnlRegularLicenseRequest.Visible = True
            End If
        End If
        ' Set on every request, callbacks included.
        cbCommand.LoadingPanelClientTemplate = UI.Utilities.GetLoadingPanelClientTemplate(AppPath)

    End Sub

    Private Sub chkTrialLicense_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkTrialLicense.CheckedChanged
        ' Checking puts "TRIAL" in the invoice box, the same marker Page_Load tests for, and
        ' clears the account; unchecking restores the email and invoice stored in TempLicense.
        If chkTrialLicense.Checked = True Then
            tblAccount.Visible = False
            txtAccount.Text = ""
            txtInvoice.Text = "TRIAL"
            pnlTrialLicenseRequest.Visible = True
            pnlRegularLicenseRequest.Visible = False
        Else
            txtAccount.Text = TempLicense.Email
            txtInvoice.Text = TempLicense.Invoice
            tblAccount.Visible = True
            pnlTrialLicenseRequest.Visible = False
            pnlRegularLicenseRequest.Visible = True
        End If
    End Sub

    Private Sub cmdManual_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdManual.Click
        ' Passing False as the second argument lets the page finish instead of ending the response
        ' at once.
        Response.Redirect(ResolveUrl("~/DesktopModules/Welnovel/DMX/Addons/DocView/LicenseManualCall.aspx") & "?tabid=" & TabId, False)
    End Sub

    Private Sub cmdReturn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReturn.Click
        Response.Redirect(NavigateURL(TabId), False)
    End Sub

#End Region

#Region " Helper Functions "

    ''' <summary>
    ''' Parameters(0) picks the command, and Parameters(1) and (2) hold the email and invoice, both
    ''' trimmed. A missing parameter throws and is caught by the outer handler. Whatever ends up in
    ''' output is rendered as a literal into the callback's output.
    ''' </summary>
    Private Sub cbCommand_Callback(ByVal sender As System.Object, ByVal e As ComponentArt.Web.UI.CallBackEventArgs) Handles cbCommand.Callback
        Dim output As String = ""

        Try
            Select Case e.Parameters(0).ToLower
                Case "requestactivationwebservice"
                    Dim licwebservice As New LicenseQuery.LicenseQuery
                    Dim serverResponse As String = ""
                    Try
                        With TempLicense
                            .Email = e.Parameters(1).Trim
                            .Invoice = e.Parameters(2).Trim
                            ' The license, with the new email and invoice, is sent encrypted; the
                            ' reply is parsed into TempLicense, and any error text has its
                            ' newlines turned into HTML line breaks.
                            serverResponse = licwebservice.RequestActivationKeyFromServerKey(TempLicense.ToEncryptedString, "Welnovel", "DMX")
                            Dim sError As String = ""
                            LicenseController.ParseKeyIntoLicense(TempLicense, sError, serverResponse)
                            output = sError.Replace(ControlChars.NewLine, "<br />")
                        End With
                    Catch ex As Exception
                        ' The raw reply is shown with the error; it is still empty if the web
                        ' service call itself threw.
                        output = "ERROR: " & ex.Message & "<br />REQUEST RESPONSE: " & serverResponse
                    End Try

                Case "requestactivationweb"
                    With TempLicense
                        .Email = e.Parameters(1).Trim
                        .Invoice = e.Parameters(2).Trim
                    End With
                    ' This is the web page
                    Dim web As New WebRequest
                    web.Url = "http://www.welnovel.net/DesktopModules/Welnovel/Licenses/DirectRequest.aspx"
                    ' The three fields are posted as hidden form data; the server key is the
                    ' encrypted form of the current TempLicense.
                    web.PostMode = WebRequest.PostModeType.HiddenPost
                    web.AddPostdata("hidProduct", "DMX")
                    web.AddPostdata("hidDeveloper", "Welnovel")
                    web.AddPostdata("xhidServerKey", TempLicense.ToEncryptedString)

                    Dim responsePage As WebPage = web.GetResponsePage
                    ' The key is taken only when "][" appears in the body, as the text from the
                    ' first "[" to the last "]" inclusive. For "abc[k1][k2]xyz", start is 3 and
                    ' last is 10, so the one-based Mid(body, 4, 8) gives "[k1][k2]".
                    If responsePage.BodyContents.IndexOf("][") > -1 Then
                        Dim start As Integer = responsePage.BodyContents.IndexOf("[")
                        Dim last As Integer = responsePage.BodyContents.LastIndexOf("]")
                        Dim newstr As String = Mid(responsePage.BodyContents, start + 1, last - start + 1)
                        Try
                            Dim sError As String = ""
                            LicenseController.ParseKeyIntoLicense(TempLicense, sError, newstr)

                            output = sError.Replace(ControlChars.NewLine, "<br />")

                        Catch ex As Exception
                            output = "ERROR: " & ex.Message
                        End Try
                    Else
                        ' Without the marker, an empty body is reported as an error; any other
                        ' body is passed back unchanged as the message.
                        If responsePage.BodyContents = "" Then
                            output = "ERROR: No response from server"
                        Else
                            output = responsePage.BodyContents
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' The localized "Callback.Error" string is formatted with the exception message and
            ' the stack trace.
            output = String.Format(Localization.GetString("Callback.Error", LocalResourceFile), ex.Message, ex.StackTrace)
        End Try

        Dim lit As New LiteralControl(output)
        lit.RenderControl(e.Output)
    End Sub

    Protected Overrides Sub LoadViewState(ByVal savedState As Object)
        ' The saved state is the two-slot array from SaveViewState: slot 0 holds the base state
        ' and slot 1 holds the license XML. A failure while loading the base state is ignored.
        If savedState IsNot Nothing Then
            Dim myState As Object() = CType(savedState, Object())

            ' Load State from the array of objects that was saved 
            ' at ViewStateSave.
            ' Load Base State if it is not null
            If myState(0) IsNot Nothing Then
                Try
                    MyBase.LoadViewState(myState(0))
                Catch ex As Exception
                End Try

            End If
            If myState(1) IsNot Nothing Then
                ' A new License is built from the XML and replaces the field, so on a postback
                ' TempLicense returns this restored object.
                _tempLicense = New Licensing.License
                _tempLicense.ReadXml(CStr(myState(1)))
            End If
        End If
    End Sub

    Protected Overrides Function SaveViewState() As Object
        ' New Object(1) makes two elements, indices 0 and 1.
        Dim allStates As Object() = New Object(1) {}
        ' Save the Base Controls ViewState
        Try
            allStates(0) = MyBase.SaveViewState
        Catch ex As Exception
        End Try

        ' With no license, slot 1 holds an empty string rather than Nothing, so LoadViewState
        ' still enters its slot-1 branch and builds a License from it.
        Dim objString As String = ""
        If _tempLicense IsNot Nothing Then
            _tempLicense.WriteXml(objString)
        End If
        allStates(1) = objString

        Return allStates

    End Function
#End Region

End Class
