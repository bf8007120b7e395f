<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Asset_Browser" %>
<%@ Register TagPrefix="mvx" Namespace="MIVERIX.Web.WebControls" Assembly="MIVERIX.Web" %>
<html>
<body>
<xml id="xmlFiles"><mvx:WC_XML id="WC_XML1" runat="server" /></xml>
<div id="divFiles"></div>
<iframe id="frmUpload" src="Asset_Upload.aspx" onload="uploadLoaded(this)"></iframe>
<script type="text/javascript">
var files = document.getElementById("xmlFiles").getElementsByTagName("File");
for (var i = 0; i < files.length; i++)
  document.getElementById("divFiles").innerHTML += "<a href='" + files[i].getAttribute("URL") + "'>" + files[i].getAttribute("FN") + "</a><br>";
function uploadLoaded(frm) {
  var doc = frm.contentWindow.document;
  if (doc.getElementById("txtSaved").value == "1") { location.reload(); return; }
  doc.getElementById("txtEntityType").value = "<%= EntityType %>";
  doc.getElementById("txtEntityId").value = "<%= EntityId %>";
}
</script>
</body>
</html>
