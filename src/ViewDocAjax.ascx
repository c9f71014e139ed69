<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.ViewDocAjax" %>
<%@ Register TagPrefix="ComponentArt" Namespace="ComponentArt.Web.UI" Assembly="ComponentArt.Web.UI" %>
<div class="DocViewCommands"><a href="#" onclick="mailMe(); return false;">Mail me this document</a></div>
<ComponentArt:CallBack ID="DetailsCallBack" runat="server" OnCallback="DetailsCallBack_Callback"></ComponentArt:CallBack>
<ComponentArt:CallBack ID="CommandCallBack" runat="server" />
<ComponentArt:Dialog ID="dlgFeedback" runat="server">
  <ComponentArt:CallBack ID="CommandWithFeedbackCallback" runat="server" />
</ComponentArt:Dialog>
<asp:Image ID="Image1" runat="server" ImageUrl="~/DesktopModules/Welnovel/DMX/images/loading.gif" Visible="false" />
<script type="text/javascript">
  function loadFirst() { DetailsCallBack.Callback('ent<%= Settings.RootId %>'); }
  function mailMe() {
    var header = document.querySelector('#<%= DetailsCallBack.ClientID %> [data-entry]');
    if (!header) return;
    dlgFeedback.Show();
    CommandWithFeedbackCallback.Callback('mailme', header.getAttribute('data-entry'));
  }
</script>
