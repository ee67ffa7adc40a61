<%@ Page Language="vb" AutoEventWireup="false" Codebehind="processUser.aspx.vb" Inherits="requestXpress.ProcessUser" %>
<html>
<body>
<script>
<%# UserDetailRS %>
</script>
</body>
</html>
