<%@ Page Language="C#" Inherits="MIVERIX.MIVERIXAnalysis_Print_Analisys_Export" %>
