<%@ Page AutoEventWireup="false" EnableViewState="false" Inherits="CylaTia.Clients.WebMail.Mondo.Request" %>
