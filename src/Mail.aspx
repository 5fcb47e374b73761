<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mail" %>
<%@ Register TagPrefix="mondo" TagName="LanguageToken" Src="~/Mondo/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="mondo" TagName="StyleHeader" Src="~/Mondo/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="mondo" TagName="ScriptsInclude" Src="~/Mondo/ScriptsInclude.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderStart" Src="~/Mondo/uscPageBorder_Start.ascx" %>
<%@ Register TagPrefix="mondo" TagName="BorderEnd" Src="~/Mondo/uscPageBorder_End.ascx" %>
<!DOCTYPE html>
<html>
<head>
<title>Mail options</title>
<mondo:StyleHeader ID="UscStyleHeader1" runat="server" />
<mondo:ScriptsInclude ID="ScriptsInclude" runat="server" />
<script type="text/javascript">
function Feedback(section, message, postback) { var e = document.getElementById('feedback'); e.innerHTML += '<p class="error" data-section="' + section + '">' + message + '</p>'; }
function OnSubmitSuccess() { document.getElementById('feedback').innerHTML = '<p class="saved">Saved</p>'; }
</script>
</head>
<body>
<mondo:LanguageToken ID="uscToken" runat="server" />
<form id="genform" runat="server">
<% WriteFormValidationField(); %>
<div id="feedback"></div>
<mondo:BorderStart ID="EditorFrameHeader" runat="server" />
<p><asp:CheckBox ID="chkSpellcheck" runat="server" Text="Check spelling before sending" /></p>
<p>Font <asp:DropDownList ID="optFont" runat="server" /> Size <asp:TextBox ID="txtEditorFontSize" runat="server" /></p>
<p><asp:CheckBox ID="chkAddNewContact" runat="server" Text="Add new recipients to contacts" /></p>
<mondo:BorderEnd ID="EditorFrameFooter" runat="server" />
<mondo:BorderStart ID="AutoResponseFrameHeader" runat="server" />
<p><asp:CheckBox ID="chkEnableAutoResponse" runat="server" Text="Send an automatic response" /> <asp:CheckBox ID="chkEnableOOFRestriction" runat="server" Text="Only to known senders" /></p>
<p>Subject <asp:TextBox ID="txtSubject" runat="server" /></p>
<p><asp:TextBox ID="txtAutoResponse" runat="server" TextMode="MultiLine" Rows="6" Columns="60" /></p>
<mondo:BorderEnd ID="AutoResponseFrameFooter" runat="server" />
<mondo:BorderStart ID="MailboxRedirectionFrameHeader" runat="server" />
<p><asp:CheckBox ID="chkRedirect" runat="server" Text="Redirect mail" /> <asp:CheckBox ID="chkKeepCopy" runat="server" Text="Keep a copy" /></p>
<p><asp:TextBox ID="txtRedirect" runat="server" TextMode="MultiLine" Rows="3" Columns="60" /></p>
<mondo:BorderEnd ID="MailboxRedirectionFrameFooter" runat="server" />
<mondo:BorderStart ID="IdentitiesFrameHeader" runat="server" /><mondo:BorderEnd ID="UscPageBorder_End1" runat="server" />
<mondo:BorderStart ID="IdentityPropsFrameHeader" runat="server" /><mondo:BorderEnd ID="UscPageBorder_End2" runat="server" />
<mondo:BorderStart ID="SignaturesFrameHeader" runat="server" /><mondo:BorderEnd ID="UscPageBorder_End3" runat="server" />
<mondo:BorderStart ID="SignaturePropsFrameHeader" runat="server" />
<p><asp:TextBox ID="txtIdentitySignatureText" runat="server" TextMode="MultiLine" CssClass="sig_edit" /></p>
<mondo:BorderEnd ID="UscPageBorder_End4" runat="server" />
<mondo:BorderStart ID="EmailSignatureFrameHeader" runat="server" />
<p><asp:CheckBox ID="chkAutoSignature" runat="server" Text="Add the signature to new messages" /></p>
<p><asp:TextBox ID="txtSignatureText" runat="server" TextMode="MultiLine" Rows="6" Columns="60" CssClass="sig_edit" /></p>
<mondo:BorderEnd ID="EmailSignatureFrameFooter" runat="server" />
<mondo:BorderStart ID="WhiteListFrameHeader" runat="server" /><mondo:BorderEnd ID="WhiteListFrameFooter" runat="server" />
<mondo:BorderStart ID="BlackListFrameHeader" runat="server" /><mondo:BorderEnd ID="BlackListFrameFooter" runat="server" />
<p><input type="submit" value="Save" /></p>
</form>
</body>
</html>
