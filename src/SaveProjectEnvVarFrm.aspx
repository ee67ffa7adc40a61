<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveProjectEnvVarFrm.aspx.vb" Inherits="requestXpress.SaveProjectEnvVarFrm" %>
<html>
<body>
<form id="SaveProjectEnvVarFrm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" name="ProjectTypeRS">
<input type="hidden" name="EnvironmentRS">
</form>
</body>
</html>
