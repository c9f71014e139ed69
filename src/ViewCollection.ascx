<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.ViewCollection" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<div class="DocViewCommands"><a href="#" onclick="mailMe(); return false;">Mail me the chosen documents</a></div>
<ComponentArt:Splitter ID="Splitter1" runat="server">
  <ComponentArt:SplitterLayout ID="Regular" runat="server" />
  <ComponentArt:SplitterPaneContent ID="TreeViewContent" runat="server">
    <ComponentArt:CallBack ID="TreeviewCallBack" runat="server">
      <ComponentArt:TreeView ID="TreeView1" runat="server" />
    </ComponentArt:CallBack>
  </ComponentArt:SplitterPaneContent>
  <ComponentArt:SplitterPaneContent ID="DetailsContent" runat="server">
    <ComponentArt:CallBack ID="DetailsCallBack" runat="server" OnCallback="DetailsCallBack_Callback">
      <asp:PlaceHolder ID="plhDetailsContents" runat="server" />
    </ComponentArt:CallBack>
  </ComponentArt:SplitterPaneContent>
</ComponentArt:Splitter>
<ComponentArt:CallBack ID="CommandCallBack" runat="server" />
<ComponentArt:Dialog ID="dlgFeedback" runat="server">
  <ComponentArt:CallBack ID="CommandWithFeedbackCallback" runat="server" />
</ComponentArt:Dialog>
<asp:Image ID="Image1" runat="server" ImageUrl="~/DesktopModules/Welnovel/DMX/images/loading.gif" Visible="false" />
<asp:TextBox ID="hidStuff" runat="server" CssClass="hidStuff" style="display:none" />
