<%@ Page Language="C#" Inherits="MIVERIXAnalysis_Presentation_Presentation" %>
<html dir="<%= UIDir %>">
<head><title><%= STitle %></title>
<%= ScriptBehind %>
<%= AdminScriptBehind %>
</head>
<body class="<%= UITheme %>" data-usertype="<%= UserType %>" data-reportid="<%= ReportId %>" data-reportmode="<%= ReportMode %>">
<div id="Loading"><%= MSGLoading %></div>
<xml id="PresentationData"><% GetData(); %></xml>
</body>
</html>
