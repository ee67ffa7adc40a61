<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessClient.aspx.vb" Inherits="requestXpress.ProcessClient" %>
<html>
<head><title>Client</title>
<script>
var AddressRS = '<%# HttpUtility.JavaScriptStringEncode(AddressRS) %>';
var ContactRS = '<%# HttpUtility.JavaScriptStringEncode(ContactRS) %>';
var ProjectRS = '<%# HttpUtility.JavaScriptStringEncode(ProjectRS) %>';
</script>
</head>
<body>
<form name="ProcessClient">
<%# ClientDetailRS %>
</form>
</body>
</html>
