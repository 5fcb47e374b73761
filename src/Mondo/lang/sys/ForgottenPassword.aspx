<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.ForgottenPassword" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptTranslationsArray" Src="~/Mondo/ScriptTranslationsArray.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Forgotten password</title>
<mondo:StyleHeader ID="UscStyleHeader" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<mondo:ScriptTranslationsArray ID="ScriptTranslationsArray" runat="server" />
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="frmSecretQuestions" runat="server">
<asp:Panel ID="panelSecretQuestions" runat="server">
<p><asp:TextBox ID="txtSecretQuestion1" runat="server" ReadOnly="true" /> <asp:TextBox ID="txtAnswer1" runat="server" /></p>
<p><asp:TextBox ID="txtSecretQuestion2" runat="server" ReadOnly="true" /> <asp:TextBox ID="txtAnswer2" runat="server" /></p>
<p><asp:LinkButton ID="LinkBtn1" runat="server">Reset my password</asp:LinkButton></p>
</asp:Panel>
<asp:Panel ID="panelMessage" runat="server">
<asp:Table ID="Table1" runat="server"><asp:TableRow><asp:TableCell><asp:Label ID="lblMessage" runat="server" /></asp:TableCell></asp:TableRow>
<asp:TableRow><asp:TableCell ID="cellNewPassword"><asp:TextBox ID="txtNewPassword" runat="server" ReadOnly="true" /></asp:TableCell></asp:TableRow></asp:Table>
</asp:Panel>
</form>
</body>
</html>
