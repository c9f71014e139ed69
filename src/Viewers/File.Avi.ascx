<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Avi" %>
<embed class="DocViewEmbed" src="<%= DownloadUrl %>" type="video/x-msvideo" width="640" height="480" />
