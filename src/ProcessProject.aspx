<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessProject.aspx.vb" Inherits="requestXpress.ProcessProject" %>
<html>
<head><title>Project</title>
<script>
var ClientRS = '<%# HttpUtility.JavaScriptStringEncode(ClientRS) %>';
var AreaRS = '<%# HttpUtility.JavaScriptStringEncode(AreaRS) %>';
var VersionRS = '<%# HttpUtility.JavaScriptStringEncode(VersionRS) %>';
var ProjectContactRS = '<%# HttpUtility.JavaScriptStringEncode(ProjectContactRS) %>';
var ProjectUserRS = '<%# HttpUtility.JavaScriptStringEncode(ProjectUserRS) %>';
var DocumentRS = '<%# HttpUtility.JavaScriptStringEncode(DocumentRS) %>';
var ChangeRequestRS = '<%# HttpUtility.JavaScriptStringEncode(ChangeRequestRS) %>';
var ContactClientContactRS = '<%# HttpUtility.JavaScriptStringEncode(ContactClientContactRS) %>';
</script>
</head>
<body>
<form name="ProcessProject">
<textarea name="ProjectDescription"><%# Server.HtmlEncode(ProjectDescription) %></textarea>
</form>
<script>
<%# ProjectDetail %>
</script>
</body>
</html>
