<%@ Page Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.LicenseManualCall" %>
<!DOCTYPE html>
<html>
<head><title>Licence activation</title></head>
<body>
  <form id="form1" runat="server">
    <p><asp:Label ID="lblHelp" runat="server" /></p>
    <table>
      <tr><td><asp:Label ID="plStatusT" runat="server" CssClass="SubHead" /> <asp:Label ID="plStatusH" runat="server" CssClass="Help" /></td>
        <td><asp:Label ID="lblCheckLicense" runat="server"><%= Welnovel.DNN.Modules.DMX.DocView.Licensing.License.GetLicense().Status() %></asp:Label></td></tr>
      <tr><td><asp:Label ID="plTrialLicenseT" runat="server" CssClass="SubHead" /> <asp:Label ID="plTrialLicenseH" runat="server" CssClass="Help" /></td>
        <td><asp:CheckBox ID="chkTrialLicense" runat="server" AutoPostBack="true" /></td></tr>
      <tr><td><asp:Label ID="plAccountT" runat="server" CssClass="SubHead" /> <asp:Label ID="plAccountH" runat="server" CssClass="Help" /></td>
        <td><asp:TextBox ID="txtAccount" runat="server" /></td></tr>
      <tr><td><asp:Label ID="plInvoiceT" runat="server" CssClass="SubHead" /> <asp:Label ID="plInvoiceH" runat="server" CssClass="Help" /></td>
        <td><asp:TextBox ID="txtInvoice" runat="server" /></td></tr>
      <tr><td></td><td><asp:Button ID="cmdGenerateServerKey" runat="server" /></td></tr>
      <tr><td><asp:Label ID="plServerIdT" runat="server" CssClass="SubHead" /> <asp:Label ID="plServerIdH" runat="server" CssClass="Help" /></td>
        <td><asp:TextBox ID="txtServerId" runat="server" TextMode="MultiLine" Rows="6" Columns="80" /></td></tr>
      <tr><td><asp:Label ID="plActivationKeyT" runat="server" CssClass="SubHead" /> <asp:Label ID="plActivationKeyH" runat="server" CssClass="Help" /></td>
        <td><asp:TextBox ID="txtActivationKey" runat="server" TextMode="MultiLine" Rows="3" Columns="80" /></td></tr>
      <tr><td></td><td><asp:Button ID="cmdUpload" runat="server" /></td></tr>
    </table>
    <p><asp:Label ID="lblReport" runat="server" /></p>
    <p><asp:LinkButton ID="cmdReturn" runat="server" /></p>
  </form>
</body>
</html>
