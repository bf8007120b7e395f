<%@ Page Language="C#" Inherits="TemplatesServer_Assets_ImageSelector" %>
<% getTransformDom(); %>
