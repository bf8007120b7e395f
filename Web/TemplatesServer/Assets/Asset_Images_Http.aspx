<%@ Page Language="C#" Inherits="TemplatesServer_Assets_Asset_Images_Http" %>
