<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.ScreenEntityPage" %>
<%@ Register TagPrefix="MIVERIX" Namespace="MIVERIX.Web.TemplatesServer" Assembly="MIVERIX.Web" %>
<html>
<head><MIVERIX:WC_ScreenEntity id="WC_ScreenEntity1" runat="server" /></head>
<body UserType="<%=UserType%>">
</body>
</html>
