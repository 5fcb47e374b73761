<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscPageBorder_End" %>
</div></div>
