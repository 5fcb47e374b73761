<%@ Control AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.uscPageBorder_Start" %>
<div class="frame"><h2 class="frame_title"><%= Server.HtmlEncode(Caption) %></h2><div class="frame_body">
