<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.AddRecipients" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Add recipients to contacts</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">function CloseWindow() { window.close(); } function CheckboxClick() { }</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="frmMain" runat="server">
<% WriteFormValidationField(); %>
<table id="tblSelectAll" runat="server"><tr><td>Tick the recipients to add to your contacts</td></tr></table>
<asp:PlaceHolder ID="phEntries" runat="server" />
<p><asp:LinkButton ID="LinkBtn" runat="server">Add to contacts</asp:LinkButton></p>
</form>
</body>
</html>
