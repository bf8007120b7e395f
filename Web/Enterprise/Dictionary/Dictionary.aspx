<%@ Page Language="C#" Inherits="Enterprise_Dictionary_Dictionary" %>
<html dir="<%= UIDir %>">
<head><title>Dictionary</title></head>
<body class="<%= UITheme %>" data-admin="<%= IsAdmin %>">
<xml id="DictionaryData"><% GetData(); %></xml>
</body>
</html>
