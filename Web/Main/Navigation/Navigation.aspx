<%@ Page Language="C#" Inherits="MIVERIX.Web.Main.Navigation.Navigation" %>
<html dir="<%= UIDir %>">
<head><title><%= ApplicationName %></title></head>
<body class="<%= UITheme %>">
<xml id="NavigationData"><% GetData(); %></xml>
</body>
</html>
