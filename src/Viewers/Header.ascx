<%@ Control Language="C#" AutoEventWireup="false" Inherits="Welnovel.DNN.Modules.DMX.DocView.Header" %>
<div class="DocViewHeader" data-entry="ent<%= RequestedEntry.EntryId %>">
  <h3><%= IconHtml(RequestedEntry.EntryType.Replace(".", "-")) %> <%= Server.HtmlEncode(RequestedEntry.Title) %></h3>
  <p class="Normal"><%= Server.HtmlEncode(RequestedEntry.Remarks) %></p>
  <% if (!RequestedEntry.IsCollection) { %><a class="CommandButton" href="<%= DownloadUrl %>"><%= DotNetNuke.Services.Localization.Localization.GetString("Download", LocalResourceFile) %></a><% } %>
</div>
