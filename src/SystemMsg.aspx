<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SystemMsg.aspx.vb" Inherits="requestXpress.SystemMsg" %>
<html>
<head><title>requestXpress</title></head>
<body>
<p><%# aSystemMsg %></p>
<p><a href="SystemLogon.aspx">Logon</a></p>
</body>
</html>
