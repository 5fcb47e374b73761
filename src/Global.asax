<%@ Application Inherits="CylaTia.Clients.WebMail.GlobalApplication" %>
