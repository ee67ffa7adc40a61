<%@ Page Language="vb" AutoEventWireup="false" Codebehind="LU_Project.aspx.vb" Inherits="requestXpress.LU_Project" %>
<html>
<head>
<script>
var EnvironmentRS = '<%# HttpUtility.JavaScriptStringEncode(EnvironmentRS) %>';
<%# LU_Process %>
</script>
</head>
<body></body>
</html>
