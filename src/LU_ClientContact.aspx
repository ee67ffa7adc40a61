<%@ Page Language="vb" AutoEventWireup="false" Codebehind="LU_ClientContact.aspx.vb" Inherits="requestXpress.LU_ClientContact" %>
<html>
<head>
<script>
var ContactClientContactRS = '<%# HttpUtility.JavaScriptStringEncode(ContactClientContactRS) %>';
</script>
</head>
<body></body>
</html>
