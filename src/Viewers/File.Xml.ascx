<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.File_Xml" %>
<pre class="DocViewXml"><asp:PlaceHolder ID="plhContents" runat="server" /></pre>
