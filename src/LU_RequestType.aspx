<%@ Page Language="vb" AutoEventWireup="false" Codebehind="LU_RequestType.aspx.vb" Inherits="requestXpress.LU_RequestType" %>
<html>
<body>
<script>
var EventProcessRS = '<%# HttpUtility.JavaScriptStringEncode(EventProcessRS) %>';
var LUEventID = '<%# PStrLUEvent %>';
<%# PStrScript %>
<%# OutcomeList %>
</script>
</body>
</html>
