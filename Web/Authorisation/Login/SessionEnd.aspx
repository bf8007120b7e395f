<%@ Page Language="C#" Inherits="Authorisation_Login_SessionEnd" %>
<html>
<head><title><%= ApplicationName %></title></head>
<body><p>Your session has ended. <a href="../../Default.aspx" target="_top">Log in again</a></p></body>
</html>
