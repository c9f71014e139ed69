<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Bmp" %>
<embed class="DocViewEmbed" src="<%= DownloadUrl %>" type="image/bmp" />
