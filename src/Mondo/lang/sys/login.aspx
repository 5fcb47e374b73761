<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.login" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title><%= sAccountLogin %></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<%= RevealPassword() %>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="frmLogin" runat="server">
<h1><%= sAccountLogin %></h1>
<p><label for="txtUsername"><%= uscToken.GetText("[ME_TXT-Username]", true) %></label> <asp:TextBox ID="txtUsername" runat="server" /></p>
<p><label for="txtPassword">Password</label> <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></p>
<p><asp:TextBox ID="txtKey" runat="server" /></p>
<p><asp:DropDownList ID="ddlLanguages" runat="server" /> <asp:DropDownList ID="ddlSkins" runat="server" /></p>
<p><asp:CheckBox ID="chkRemember" runat="server" /></p>
<input type="hidden" id="loginParam" runat="server" />
<input type="hidden" id="Token" runat="server" />
<input type="hidden" id="AuthId" runat="server" />
<p><input type="submit" value="<%= sLoginBtnText %>" onclick="document.getElementById('loginParam').value='SubmitLogin';" /></p>
<% if (PasswordRecoveryEnabled) { %><p><a href="ForgottenPassword.aspx"><%= sForgottenPasswordText %></a></p><% } %>
</form>
<form id="subform" runat="server" visible="false"></form>
<mondo:ScriptsInclude ID="ScriptsInclude1" runat="server" />
</body>
</html>
