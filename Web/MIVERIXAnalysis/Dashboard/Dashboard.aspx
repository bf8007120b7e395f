<%@ Page Language="C#" Inherits="MIVERIXAnalysis_Dashboard_Dashboard" %>
<html dir="<%= UIDir %>">
<head><title><%= STitle %></title>
<script src="../Assets/Analysis.js"></script>
<script src="Assets/DashboardViewer.js"></script>
<%= ScriptBehind %>
<%= AdminScriptBehind %>
</head>
<body class="<%= UITheme %>" data-usertype="<%= UserType %>" data-reportid="<%= ReportId %>" data-reportmode="<%= ReportMode %>" data-admin="<%= IsAdmin %>" data-displaymethod="<%= DisplayMethod %>">
<script type="text/xml" id="DashboardData"><% GetData(); %></script>
</body>
</html>
