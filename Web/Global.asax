<%@ Application Inherits="dorrador.Web.Global" %>
