<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessDynamicLookup.aspx.vb" Inherits="requestXpress.ProcessDynamicLookup" %>
<html>
<head>
<script>
var LookupRS = '<%# HttpUtility.JavaScriptStringEncode(LookupRS) %>';
<%# SetFunction %>
<%# LookupScript %>
</script>
</head>
<body></body>
</html>
