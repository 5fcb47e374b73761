<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Mondo.SecurePage" %>
<% EnsureValidSession(); %><!DOCTYPE html>
<html>
<head><title>Web Mail</title></head>
<body>
<p id="account">Signed in as <%= Server.HtmlEncode(Session["AUTH_USERNAME"] + "@" + Session["AUTH_ACCOUNT"]) %></p>
<ul>
<li><a href="Compose.aspx">Compose</a></li>
<li><a href="../../../Mail.aspx">Mail options</a></li>
<li><a href="../../../General.aspx">General options</a></li>
<li><a href="../../../Advanced.aspx">Advanced options</a></li>
<li><a href="../../../Services.aspx">Services</a></li>
</ul>
</body>
</html>
