<%@ Page Language="C#" Inherits="MIVERIXAnalysis_Dashboard_Dashboard" %>
<html dir="<%= UIDir %>">
<head><title><%= STitle %></title>
<%= ScriptBehind %>
<%= AdminScriptBehind %>
</head>
<body class="<%= UITheme %>" data-usertype="<%= UserType %>" data-reportid="<%= ReportId %>" data-reportmode="<%= ReportMode %>" data-admin="<%= IsAdmin %>" data-displaymethod="<%= DisplayMethod %>">
<xml id="DashboardData"><% GetData(); %></xml>
</body>
</html>
