<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.General" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderStart" Src="~/Mondo/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<%@ Register TagPrefix="mondo" TagName="FileUpload" Src="~/Mondo/uscFileUpload.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ContactDetails" Src="~/ContactDetails.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>General options</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="generalform" runat="server">
<% WriteFormValidationField(); %>
<mondo:BorderStart ID="AccountSettingsFrameHeader" runat="server" />
<p>Default address <asp:DropDownList ID="dlDefaultAddress" runat="server" /></p>
<mondo:BorderEnd ID="AccountSettingsFrameFooter" runat="server" />
<mondo:BorderStart ID="PasswordRecoveryFrameHeader" runat="server" /><mondo:BorderEnd ID="PasswordRecoveryFrameFooter" runat="server" />
<mondo:BorderStart ID="RegionalSettingsFrameHeader" runat="server" />
<p>Character set <asp:DropDownList ID="dlCharSet" runat="server" /></p>
<p>Time zone <asp:DropDownList ID="dlTimeZone" runat="server" /></p>
<p>Culture <asp:DropDownList ID="dlCulture" runat="server" /></p>
<mondo:BorderEnd ID="RegionalSettingsFrameFooter" runat="server" />
<mondo:BorderStart ID="ContactDetailsFrameHeader" runat="server" />
<mondo:ContactDetails ID="ContactDetails" runat="server" />
<mondo:BorderEnd ID="ContactDetailsFrameFooter" runat="server" />
<mondo:BorderStart ID="PersonaliseFrameHeader" runat="server" />
<p>Watermark <%= Server.HtmlEncode(GetMyFilesWatermarkImageName()) %> <mondo:FileUpload ID="uscFileUpload" runat="server" /></p>
<mondo:BorderEnd ID="PersonaliseFrameFooter" runat="server" />
</form>
</body>
</html>
