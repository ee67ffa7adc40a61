<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmUser.aspx.vb" Inherits="requestXpress.FrmUser" %>
<html>
<head><title>User</title>
<script>
<%# aSecurityLevel %>
var ClientContactRS = '<%# HttpUtility.JavaScriptStringEncode(ClientContactRS) %>';
</script>
</head>
<body>
<form name="UserFrm">
<input type="hidden" name="RSPrimaryID">
User Name: <input type="text" name="UserNameEdit"><br>
Security Level: <select name="SecurityLevelCmb"><%# SecurityLevel %></select><br>
Client: <select name="ClientNameCmb"><option value=-2><%# ClientNameRS %></select><br>
Contact: <select name="ClientContactCmb"><option value=-1></select><br>
<input type="checkbox" name="DisabledChkBox"> Disabled
<input type="checkbox" name="LockedOutChkBox"> Locked Out<br>
Session Timeout: <input type="text" name="SessionTimeout"><br>
<%# AdminPanel %>
</form>
</body>
</html>
