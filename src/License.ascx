<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.License" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<table class="License">
  <tr><td><dnn:Label ID="plStatus" runat="server" ResourceKey="plStatus" Suffix=":" /></td>
    <td><asp:Label ID="lblCheckLicense" runat="server" CssClass="Normal"><%= Welnovel.DNN.Modules.DMX.DocView.Licensing.License.GetLicense().Status() %></asp:Label></td></tr>
  <tr><td><dnn:Label ID="plTrialLicense" runat="server" ResourceKey="plTrialLicense" ControlName="chkTrialLicense" Suffix=":" /></td>
    <td><asp:CheckBox ID="chkTrialLicense" runat="server" AutoPostBack="true" /></td></tr>
</table>
<table id="tblAccount" runat="server" class="License">
  <tr><td><dnn:Label ID="plAccount" runat="server" ResourceKey="plAccount" ControlName="txtAccount" Suffix=":" /></td>
    <td><asp:TextBox ID="txtAccount" runat="server" /></td></tr>
  <tr><td><dnn:Label ID="plInvoice" runat="server" ResourceKey="plInvoice" ControlName="txtInvoice" Suffix=":" /></td>
    <td><asp:TextBox ID="txtInvoice" runat="server" /></td></tr>
</table>
<asp:Panel ID="pnlRegularLicenseRequest" runat="server">
  <input type="button" value="Request activation (web service)" onclick="requestActivation('requestactivationwebservice')" />
  <input type="button" value="Request activation (web page)" onclick="requestActivation('requestactivationweb')" />
</asp:Panel>
<asp:Panel ID="pnlTrialLicenseRequest" runat="server">
  <input type="button" value="Request a trial licence" onclick="requestActivation('requestactivationwebservice')" />
</asp:Panel>
<p><dnn:Label ID="plServerId" runat="server" ResourceKey="plServerId" /> <dnn:Label ID="plActivationKey" runat="server" ResourceKey="plActivationKey" /></p>
<ComponentArt:CallBack ID="cbCommand" runat="server" />
<p><asp:Button ID="cmdManual" runat="server" Text="Manual" CssClass="CommandButton" /> <asp:LinkButton ID="cmdReturn" runat="server" Text="Return" CssClass="CommandButton" CausesValidation="false" /></p>
<script type="text/javascript">
  function requestActivation(command) {
    var account = document.getElementById('<%= txtAccount.ClientID %>'), invoice = document.getElementById('<%= txtInvoice.ClientID %>');
    cbCommand.Callback(command, account ? account.value : '', invoice ? invoice.value : 'TRIAL');
  }
</script>
