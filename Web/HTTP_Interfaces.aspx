<%@ Page Language="C#" Inherits="HTTP_Interfaces" %>
