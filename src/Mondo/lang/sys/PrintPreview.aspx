<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.PrintPreview" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="Access" Src="~/Mondo/uscAccess.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(WindowTitle) %></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
</head>
<body onload="window.print();">
<mondo:LanguageToken ID="uscToken" runat="server" />
<mondo:Access ID="uscAccess" runat="server" />
<form id="frmPrint" runat="server">
<table id="MessageHeader">
<tr><th>From</th><td id="From"><%= sFromAlias %></td></tr>
<tr><th>To</th><td id="To"><%= ToRecipients %></td></tr>
<tr><th>Cc</th><td id="Cc"><%= CCRecipients %></td></tr>
<tr><th>Subject</th><td id="Subject"><%= Subject %></td></tr>
<tr><th>Date</th><td id="Received"><%= Server.HtmlEncode(Received) %></td></tr>
<% if (gNumAttachments > 0) { %><tr><th>Attachments</th><td id="Attachments"><%= Server.HtmlEncode(gAttachmentsList) %></td></tr><% } %>
</table>
<div id="MessageBody"><%= Body %></div>
<asp:Literal ID="litImgAttachments" runat="server" />
<p><a href="<%= gCloseJS %>">Close</a></p>
</form>
</body>
</html>
