<%@ Page Language="C#" Inherits="HTTP_ExternalInterfaces" %>
