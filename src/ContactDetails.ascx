<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.ContactDetails" %>
<p><%= Server.HtmlEncode(GetDisplayName()) %> &lt;<%= Server.HtmlEncode(GetAddress()) %>&gt;</p>
