<%@ Page Language="C#" Inherits="MIVERIX.Web.UserSettings.UserSettings_HTTP" %>
