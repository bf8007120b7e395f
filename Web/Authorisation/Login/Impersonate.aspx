<%@ Page Language="C#" Inherits="MIVERIX.Web.Authorisation.Impersonate" %>
