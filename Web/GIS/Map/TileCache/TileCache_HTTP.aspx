<%@ Page Language="C#" Inherits="MIVERIX.Web.GIS.GIS_TileCache_HTTP" %>
