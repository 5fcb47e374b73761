<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.ComposeAppointment" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="Access" Src="~/Mondo/uscAccess.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderStart" Src="~/Mondo/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<%@ Register TagPrefix="mondo" TagName="AppointmentDetails" Src="~/AppointmentDetails.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(gPageTitle) %></title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">
var Appointment = { id: '<%= HttpUtility.JavaScriptStringEncode(gAppointmentID) %>', date: '<%= HttpUtility.JavaScriptStringEncode(gDate) %>', folder: '<%= HttpUtility.JavaScriptStringEncode(gRelativeFolderPath) %>', mode: '<%= HttpUtility.JavaScriptStringEncode(gPageMode) %>', resource: '<%= HttpUtility.JavaScriptStringEncode(gResourceID) %>', access: '<%= gAccessType %>', scope: '<%= HttpUtility.JavaScriptStringEncode(gInstanceScope) %>' };
</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<mondo:Access ID="uscAccess" runat="server" />
<mondo:BorderStart ID="AppointmentDetailsFrameHeader" runat="server" />
<mondo:AppointmentDetails ID="uscApptDetails" runat="server" />
<mondo:BorderEnd ID="AppointmentDetailsFrameFooter" runat="server" />
</body>
</html>
