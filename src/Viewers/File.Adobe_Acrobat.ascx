<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Adobe_Acrobat" %>
<embed class="DocViewEmbed" src="<%= DownloadUrl %>" type="application/pdf" width="100%" height="600" />
