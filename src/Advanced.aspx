<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Advanced" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderStart" Src="~/Mondo/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<!DOCTYPE html>
<html>
<head id="Head1" runat="server">
<title>Advanced options</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">var ImportDefaults = { caldav: '<%= defaultCalDAVURL %>', carddav: '<%= defaultCardDAVURL %>', imapServer: '<%= defaultIMAPServer %>', imapPort: '<%= defaultIMAPPort %>', imapSSL: '<%= defaultIMAPSSL %>' };</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<mondo:BorderStart ID="SpamFilteringFrameHeader" runat="server" /><mondo:BorderEnd ID="SpamFilteringFrameFooter" runat="server" />
<mondo:BorderStart ID="MailboxFilteringFrameHeader" runat="server" /><mondo:BorderEnd ID="MailboxFilteringFrameFooter" runat="server" />
<mondo:BorderStart ID="MailboxFilteringPropertiesFrameHeader" runat="server" /><mondo:BorderEnd ID="MailboxFilteringPropertiesFrameFooter" runat="server" />
<mondo:BorderStart ID="POPRetrievalAccountsFrameHeader" runat="server" /><mondo:BorderEnd ID="POPRetrievalAccountsFrameFooter" runat="server" />
<mondo:BorderStart ID="POPRetrievalPropertiesFrameHeader" runat="server" /><mondo:BorderEnd ID="POPRetrievalPropertiesFrameFooter" runat="server" />
<mondo:BorderStart ID="SyncMLDevicesFrameHeader" runat="server" /><mondo:BorderEnd ID="SyncMLDevicesFrameFooter" runat="server" />
<% if (ShowEASManagement()) { %><mondo:BorderStart ID="ActiveSyncDevicesFrameHeader" runat="server" /><mondo:BorderEnd ID="ActiveSyncDevicesFrameFooter" runat="server" /><% } %>
<mondo:BorderStart ID="DeviceDetectionFrameHeader" runat="server" /><mondo:BorderEnd ID="DeviceDetectionFrameFooter" runat="server" />
<% if (AllowImport()) { %><mondo:BorderStart ID="ImportFrameHeader" runat="server" /><mondo:BorderEnd ID="ImportFrameFooter" runat="server" /><% } %>
</body>
</html>
