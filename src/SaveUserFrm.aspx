<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveUserFrm.vb" Inherits="requestXpress.SaveUserFrm" %>
<html>
<body>
<form id="SaveUserForm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" id="ActionType" runat="server">
<input type="hidden" id="RecordLockedBy" runat="server">
<input type="hidden" id="UserName" runat="server">
<input type="hidden" name="UserID">
<input type="hidden" name="SecurityLevel">
<input type="hidden" name="ClientID">
<input type="hidden" name="ClientCOntactID">
<input type="hidden" name="Disabled">
<input type="hidden" name="LockedOut">
<input type="hidden" name="ResetPassword">
</form>
</body>
</html>
