<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmEventMaintenance.aspx.vb" Inherits="requestXpress.FrmEventMaintenance" %>
<html>
<head><title>Event</title>
<script>
var RoleRS = '<%# HttpUtility.JavaScriptStringEncode(RoleRS) %>';
</script>
</head>
<body>
<form name="EventFrm">
Event: <input type="text" name="EventEdit"><br>
Initial Status: <select name="InitialStatusCmb"><%# InitialStatusCmb %></select><br>
Response By: <select name="ResponseByCmb"><%# ResponseByCmb %></select><br>
Resulting Status: <select name="ResultingStatusCmb"><%# ResultingStatusCmb %></select><br>
E-mail Template: <select name="EmailTemplateCmb"><%# EmailTemplateRS %></select>
</form>
</body>
</html>
