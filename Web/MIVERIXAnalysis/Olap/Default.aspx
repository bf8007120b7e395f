<%@ Page Language="C#" Inherits="MIVERIXAnalysis_Olap_Olap" %>
<html dir="<%= UIDir %>">
<head><title><%= STitle %></title>
<script src="../Assets/Analysis.js"></script>
<script src="Assets/olapViewer.js"></script>
<%= ScriptBehind %>
<%= AdminScriptBehind %>
</head>
<body class="<%= UITheme %>" data-usertype="<%= UserType %>" data-reportid="<%= ReportId %>" data-reportmode="<%= ReportMode %>">
<div id="Loading"><%= MSGLoading %></div>
<script type="text/xml" id="OlapData"><% GetData(); %></script>
</body>
</html>
