<%@ Page Language="C#" AutoEventWireup="false" Inherits="BRAVITEC.Web._Default" %>
