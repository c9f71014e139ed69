<%@ Page Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Framework.DefaultPage" %>
<!DOCTYPE html>
<%-- Host page of the stand-in site: the tab's modules in containers (DotNetNuke.Framework.DefaultPage). --%>
<html>
<head runat="server"><title>DocView</title></head>
<body>
  <form id="Form" runat="server">
    <div class="SignIn">User: <%= HttpUtility.HtmlEncode(DotNetNuke.Entities.Users.UserController.GetCurrentUserInfo().DisplayName) %> | <a href="Login.aspx">Sign in as ...</a> | <a href="Login.aspx?user=">Sign out</a></div>
    <asp:PlaceHolder ID="ContentPane" runat="server" />
  </form>
</body>
</html>
