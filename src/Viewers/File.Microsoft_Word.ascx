<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Microsoft_Word" %>
<div class="DocViewHtml"><asp:PlaceHolder ID="plhContents" runat="server" /></div>
