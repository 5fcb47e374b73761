<%@ Page AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Session timed out</title></head>
<body><p>Your session has timed out. <a href="login.aspx">Sign in again</a>.</p></body>
</html>
