<%@ Page Language="C#" Inherits="Enterprise_Registration_RegisterSystem" %>
<html>
<head><title>Registration</title></head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
  <p>This system is not registered. Registration key: <b><%= LicenseFrom %></b></p>
  <p><a href="<%= SendMailParam %>">Send the registration key to support</a></p>
  <p>Licence file <input type="file" id="txtFile" runat="server" />
     <input type="submit" id="btnSave" runat="server" value="Save" onserverclick="btnSave_Click" /></p>
  <p><asp:Label id="lblErrorMessage" runat="server" /></p>
</form>
</body>
</html>
