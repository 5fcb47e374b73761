<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.Compose" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderStart" Src="~/Mondo/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<%@ Register TagPrefix="spell" Namespace="Keyoti.RapidSpell" Assembly="Stubs" %>
<!DOCTYPE html>
<html>
<head>
<title><asp:Literal ID="litWindowTitle" runat="server" /></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">function ResizeBody() { }</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="FrmCompose" runat="server">
<% WriteFormValidationField(); %>
<input type="hidden" id="MessageID" value="<%= Server.HtmlEncode(GetMessageID()) %>" />
<p>From <asp:DropDownList ID="ddlMsgFrom" runat="server" /> Priority <asp:DropDownList ID="ddlPriority" runat="server" /></p>
<p>To <asp:TextBox ID="txtMsgTo" runat="server" /></p>
<p>Cc <asp:TextBox ID="txtMsgCc" runat="server" /></p>
<p>Bcc <asp:TextBox ID="txtMsgBcc" runat="server" /></p>
<p>Subject <asp:TextBox ID="txtMsgSubject" runat="server" /></p>
<p>Attachments <asp:DropDownList ID="ddlAttachments" runat="server" /></p>
<p><asp:TextBox ID="txtMsgBody" runat="server" TextMode="MultiLine" Rows="20" Columns="80" /></p>
<p><spell:RapidSpellWebLauncher ID="rapidSpellWebLauncher" runat="server" /> <asp:LinkButton ID="LinkBtn1" runat="server">Add recipients to contacts</asp:LinkButton></p>
<mondo:BorderStart ID="addrResHeader" runat="server" /><mondo:BorderEnd ID="addrResFooter" runat="server" />
</form>
</body>
</html>
