<%@ Page Language="C#" %>
<%-- Stand-in for the vendor's licence request page: it can issue no key and refuses every request. --%>
<html><body>REFUSED: no licence key can be issued for <%= HttpUtility.HtmlEncode(Request.Form["hidProduct"]) %> here.</body></html>
