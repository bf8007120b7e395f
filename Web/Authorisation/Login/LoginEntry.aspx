<%@ Page Language="C#" Inherits="MIVERIX.Web.Authorisation.LoginEntry" %>
<html>
<head><title><%= ApplicationName %></title></head>
<body>
<form method="post" action="LoginEntry.aspx">
  <input type="hidden" name="txt_RID" value="<%= ReportId %>" />
  <p>User name <input type="text" name="username" /></p>
  <p>Password <input type="password" name="passw" /></p>
  <p><input type="submit" value="Login" /></p>
  <p><asp:Label id="lblErrorMessage" runat="server" /></p>
</form>
</body>
</html>
