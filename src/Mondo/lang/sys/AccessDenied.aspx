<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.AccessDenied" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptTranslationsArray" Src="~/Mondo/ScriptTranslationsArray.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Access denied</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<mondo:ScriptTranslationsArray ID="ScriptTranslationsArray" runat="server" />
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<h1><asp:Label ID="Label1" runat="server" Text="Access denied" /></h1>
<p>You do not have access to the page you asked for.</p>
</body>
</html>
