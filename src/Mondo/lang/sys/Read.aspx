<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.Read" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="Access" Src="~/Mondo/uscAccess.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title><asp:Literal ID="liWindowTitle" runat="server" /></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) { window.open(url, '_blank', 'width=' + w + ',height=' + h); }
function MessageDeleted(id, close) { if (close) { window.close(); } else { location.href = 'client.aspx'; } }
function ReturnToMessageList() { location.href = 'client.aspx'; }
function AddVCalPrompt(id, text) { var e = document.getElementById(id); if (e) { e.appendChild(document.createTextNode(text)); } }
function AddVCalResponseAction(id) { AddVCalPrompt(id, 'Meeting request'); }
function AddVCalUpdateAction(id) { AddVCalPrompt(id, 'Meeting update'); }
function AddVCalUpdateAttendeeAction(id) { AddVCalPrompt(id, 'Attendee response'); }
function AddVCalCancelAction(id) { AddVCalPrompt(id, 'Meeting cancelled'); }
</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<mondo:Access ID="uscAccess" runat="server" />
<form id="PreviewForm" runat="server">
<% WriteFormValidationField(); %>
<table id="MessageHeader">
<tr><th>From</th><td id="From"><%= FromAlias %> &lt;<%= FromEmail %>&gt;</td></tr>
<tr><th>To</th><td id="To"><%= Server.HtmlEncode(ToRecipients) %></td></tr>
<tr><th>Cc</th><td id="Cc"><%= Server.HtmlEncode(CCRecipients) %></td></tr>
<tr><th>Subject</th><td id="Subject"><%= Subject %></td></tr>
<tr><th>Date</th><td id="Received"><%= Server.HtmlEncode(Received) %></td></tr>
<tr><td colspan="2" id="tdVCalPrompt"></td></tr>
</table>
<asp:DropDownList ID="dlCharSet" runat="server" AutoPostBack="true" />
<input type="hidden" id="hCurMsgID" runat="server" />
<input type="hidden" name="nextprev" value="" />
<iframe id="MessageBody" src="<%= GetJSMsgBodyURL() %>" style="<%= GetMessageAreaStyle() %>"></iframe>
</form>
</body>
</html>
