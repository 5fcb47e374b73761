<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.MsgBody" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="Access" Src="~/Mondo/uscAccess.ascx" %>
<%@ Register TagPrefix="mondo" TagName="YouTubePlaylist" Src="~/Mondo/uscYouTubePlaylist.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title><asp:Literal ID="liWindowTitle" runat="server" /></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
</head>
<body>
<mondo:Access ID="uscAccess" runat="server" />
<div id="MessageBody" style="<%= GetMessageAreaStyle() %>"><%= Body %></div>
<asp:Literal ID="liImageAttachments" runat="server" />
<% if (EmbedVideoLinks) { %><mondo:YouTubePlaylist ID="uscYTPlaylist" runat="server" /><% } %>
</body>
</html>
