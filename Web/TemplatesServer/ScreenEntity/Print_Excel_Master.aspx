<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Print_Excel_Master" %>
<% transformExcelData(); %>