<%@ Application Inherits="IxviFen._1.Global" %>
