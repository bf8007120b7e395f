<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.Cache_HTTP" %>
