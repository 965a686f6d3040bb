<%@ Application Inherits="mivoTo.WebApiApplication" %>
