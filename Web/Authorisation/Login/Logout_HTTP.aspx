<%@ Page Language="C#" Inherits="Authorisation_Login_Logout_HTTP" %>
