<%@ Page Language="C#" Inherits="MIVERIX.Web.TemplatesServer.ScreenEntityHTTP" %>
