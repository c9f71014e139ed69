<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.Settings" %>
<%@ Register TagPrefix="dnn" TagName="Label" Src="~/controls/LabelControl.ascx" %>
<%@ Register TagPrefix="dv" TagName="CategoriesSelect" Src="Controls/CategoriesSelect.ascx" %>
<%@ Register TagPrefix="dmx" Namespace="Welnovel.DNN.Modules.DMX.Controls" Assembly="Welnovel.DNN.Modules.DMX" %>
<table class="Settings">
  <tr><td><dnn:Label ID="plRootColl" runat="server" ResourceKey="plRootColl" ControlName="FileSelect" Suffix=":" /></td>
    <td><dmx:FileDropDownSelect ID="FileSelect" runat="server" /></td></tr>
  <tr><td><dnn:Label ID="plControlToLoad" runat="server" ResourceKey="plControlToLoad" ControlName="ddControlToLoad" Suffix=":" /></td>
    <td><asp:DropDownList ID="ddControlToLoad" runat="server" /></td></tr>
  <tr><td><dnn:Label ID="plCacheTime" runat="server" ResourceKey="plCacheTime" ControlName="txtCacheTime" Suffix=":" /></td>
    <td><asp:TextBox ID="txtCacheTime" runat="server" />
      <asp:RequiredFieldValidator ID="Requiredfieldvalidator2" runat="server" ControlToValidate="txtCacheTime" EnableClientScript="false" Display="Dynamic" ErrorMessage="Enter the cache time in seconds" CssClass="NormalRed" />
      <asp:CompareValidator ID="Comparevalidator2" runat="server" ControlToValidate="txtCacheTime" Operator="DataTypeCheck" Type="Integer" EnableClientScript="false" Display="Dynamic" ErrorMessage="The cache time must be a whole number" CssClass="NormalRed" /></td></tr>
  <tr><td><dnn:Label ID="plMaxWidth" runat="server" ResourceKey="plMaxWidth" ControlName="txtMaxWidth" Suffix=":" /></td>
    <td><asp:TextBox ID="txtMaxWidth" runat="server" />
      <asp:RequiredFieldValidator ID="valreqVersions" runat="server" ControlToValidate="txtMaxWidth" EnableClientScript="false" Display="Dynamic" ErrorMessage="Enter the maximum width" CssClass="NormalRed" />
      <asp:CompareValidator ID="valcompVersions" runat="server" ControlToValidate="txtMaxWidth" Operator="DataTypeCheck" Type="Integer" EnableClientScript="false" Display="Dynamic" ErrorMessage="The maximum width must be a whole number" CssClass="NormalRed" /></td></tr>
  <tr><td><dnn:Label ID="plMaxHeight" runat="server" ResourceKey="plMaxHeight" ControlName="txtMaxHeight" Suffix=":" /></td>
    <td><asp:TextBox ID="txtMaxHeight" runat="server" />
      <asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="txtMaxHeight" EnableClientScript="false" Display="Dynamic" ErrorMessage="Enter the maximum height" CssClass="NormalRed" />
      <asp:CompareValidator ID="Comparevalidator1" runat="server" ControlToValidate="txtMaxHeight" Operator="DataTypeCheck" Type="Integer" EnableClientScript="false" Display="Dynamic" ErrorMessage="The maximum height must be a whole number" CssClass="NormalRed" /></td></tr>
  <tr><td><dnn:Label ID="plCategories" runat="server" ResourceKey="plCategories" Suffix=":" /></td>
    <td><dv:CategoriesSelect ID="ctlCategories" runat="server" /></td></tr>
  <tr><td><dnn:Label ID="plInclusive" runat="server" ResourceKey="plInclusive" ControlName="chkInclusive" Suffix=":" /></td>
    <td><asp:CheckBox ID="chkInclusive" runat="server" /></td></tr>
  <tr><td><dnn:Label ID="plShowAllFolders" runat="server" ResourceKey="plShowAllFolders" ControlName="chkShowAllFolders" Suffix=":" /></td>
    <td><asp:CheckBox ID="chkShowAllFolders" runat="server" /></td></tr>
</table>
