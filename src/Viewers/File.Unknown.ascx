<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Unknown" %>
<asp:Label ID="lblDownload" runat="server" CssClass="Normal"><a href="<%= DownloadUrl %>"><%= DotNetNuke.Services.Localization.Localization.GetString("Download", LocalResourceFile) %></a></asp:Label>
