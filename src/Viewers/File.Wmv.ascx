<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Wmv" %>
<embed class="DocViewEmbed" src="<%= DownloadUrl %>" type="video/x-ms-wmv" width="640" height="480" />
