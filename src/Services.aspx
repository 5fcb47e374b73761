<%@ Page AutoEventWireup="false" Inherits="CylaTia.Clients.WebMail.Services" %>
<!DOCTYPE html>
<html>
<head>
<title><%= Server.HtmlEncode(GetPageTitle()) %></title>
<link rel="stylesheet" type="text/css" href="<%= GetImagePath() %>Default/skin.css" />
</head>
<body class="<%= IsDark() ? "dark" : "" %>">
<%= GetServicesHTML() %>
</body>
</html>
