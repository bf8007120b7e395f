<%@ Page Language="C#" Inherits="HTTP_Proxy" %>
