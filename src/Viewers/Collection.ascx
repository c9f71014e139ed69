<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.Collection" %>
<asp:Repeater ID="rpContents" runat="server">
  <HeaderTemplate><ul class="DocViewCollection"></HeaderTemplate>
  <ItemTemplate><li><a href="<%# String.Format(BaseEntryUrl, Eval("EntryId")) %>"><%# Server.HtmlEncode((string)Eval("Title")) %></a></li></ItemTemplate>
  <FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
