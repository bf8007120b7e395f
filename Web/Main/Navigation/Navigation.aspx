<%@ Page Language="C#" Inherits="MIVERIX.Web.Main.Navigation.Navigation" %>
<html dir="<%= UIDir %>">
<head><title><%= ApplicationName %></title></head>
<body class="<%= UITheme %>">
<script type="text/xml" id="NavigationData"><% GetData(); %></script>
<script src="../../Templates/Assets_UI/Module.js"></script>
<script src="Assets/Navigation.js"></script>
</body>
</html>
