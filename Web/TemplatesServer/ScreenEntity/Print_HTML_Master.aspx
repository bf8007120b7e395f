<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Print_HTML_Master" %>
<% transformHTMLData(); %>