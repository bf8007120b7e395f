<%@ Page Language="C#" Inherits="MIVERIX.Web.MIVERIXAnalysis._TestOnline" %>
