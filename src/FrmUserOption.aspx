<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmUserOption.aspx.vb" Inherits="requestXpress.FrmUserOption" %>
<html>
<head><title>User Option</title>
<script>
var NodeLevelRS = '<%# HttpUtility.JavaScriptStringEncode(NodeLevelRS) %>';
</script>
</head>
<body>
<form name="UserOptionFrm">
Date Format: <select name="DateTimeFormatCmb"><option value="en-US">MM/DD/YYYY<option value="en-AU">DD/MM/YYYY</select>
</form>
<script>
<%# DateFormat %>
</script>
</body>
</html>
