<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.AddRecipientsResult" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Add recipients to contacts</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<asp:PlaceHolder ID="phAdded" runat="server" />
<asp:PlaceHolder ID="phFailed" runat="server" />
</body>
</html>
