<%@ Page Language="C#" Inherits="MIVERIXAnalysis_Olap_Olap" %>
<html dir="<%= UIDir %>">
<head><title><%= STitle %></title>
<%= ScriptBehind %>
<%= AdminScriptBehind %>
</head>
<body class="<%= UITheme %>" data-usertype="<%= UserType %>" data-reportid="<%= ReportId %>" data-reportmode="<%= ReportMode %>">
<div id="Loading"><%= MSGLoading %></div>
<xml id="OlapData"><% GetData(); %></xml>
</body>
</html>
