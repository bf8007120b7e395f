<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Assets.Asset_Upload" %>
<html>
<body>
<form id="Form1" method="post" enctype="multipart/form-data" runat="server">
<input type="hidden" id="txtSaved" runat="server" />
<input type="hidden" id="txtEntityType" runat="server" />
<input type="hidden" id="txtEntityId" runat="server" />
<input type="file" id="txtFile" runat="server" />
<input type="submit" id="btnSave" value="Save" runat="server" onserverclick="btnSave_Click" />
<div id="txtOutput" runat="server"></div>
</form>
</body>
</html>
