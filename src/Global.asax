<%@ Application Inherits="generictx.Global" %>
