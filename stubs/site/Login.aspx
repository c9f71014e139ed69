<%@ Page Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.Framework.SignInPage" %>
