<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.ViewDoc" %>
<%@ Register TagPrefix="dv" TagName="Header" Src="Viewers/Header.ascx" %>
<%@ Register TagPrefix="dv" TagName="BreadCrumbs" Src="Controls/BreadCrumbs.ascx" %>
<dv:BreadCrumbs ID="ctlBreadCrumbs" runat="server" />
<dv:Header ID="ctlHeader" runat="server" />
<div class="DocViewContents"><asp:PlaceHolder ID="plhContents" runat="server" /></div>
