<%@ Application Codebehind="global.asax.vb" Inherits="OpenMapWeb.Global" %>
