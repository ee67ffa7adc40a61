<%@ Page Language="vb" AutoEventWireup="false" Codebehind="projectTreeWinF.aspx.vb" Inherits="requestXpress.ProcessTree" %>
<html>
<body>
<script>
var LNode;
<%# strResult %>
</script>
</body>
</html>
