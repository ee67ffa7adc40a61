<%@ Application Codebehind="Global.asax.vb" Inherits="requestXpress.Global" %>
