<%@ Page AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Sign-in failed</title></head>
<body><p>Sign-in failed<%= string.IsNullOrEmpty(Request["Reason"]) ? "" : ": " + Server.HtmlEncode(Request["Reason"]) %>. <a href="login.aspx">Try again</a>.</p></body>
</html>
