<%@ Control Language="C#" AutoEventWireup="false" Inherits="DotNetNuke.UI.UserControls.LabelControl" %>
<%-- Stand-in for DNN's label control: a caption from the module's resources (DotNetNuke.UI.UserControls.LabelControl). --%>
