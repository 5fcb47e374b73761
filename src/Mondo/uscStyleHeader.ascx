<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscStyleHeader" %>
<asp:Literal ID="ltHeader" runat="server" />
