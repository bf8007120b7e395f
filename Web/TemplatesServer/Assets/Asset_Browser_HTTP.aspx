<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Asset_Browser_HTTP" %>
