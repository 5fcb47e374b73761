<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscAccess" %>
