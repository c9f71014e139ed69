<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Text" %>
<div class="DocViewText Normal"><asp:PlaceHolder ID="plhContents" runat="server" /></div>
