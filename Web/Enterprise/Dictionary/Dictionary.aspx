<%@ Page Language="C#" Inherits="Enterprise_Dictionary_Dictionary" %>
<html dir="<%= UIDir %>">
<head><title>Dictionary</title></head>
<body class="<%= UITheme %>" data-admin="<%= IsAdmin %>">
<script type="text/xml" id="DictionaryData"><% GetData(); %></script>
<script src="../../Templates/Assets_UI/Module.js"></script>
<script src="Assets/Dictionary.js"></script>
</body>
</html>
