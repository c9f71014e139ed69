<%@ Page Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Framework.SignInPage" %>
<%-- Sign-in stand-in of the host site: signs in as a sample user by name (DotNetNuke.Framework.SignInPage). --%>
