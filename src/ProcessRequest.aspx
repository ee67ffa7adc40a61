<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessRequest.aspx.vb" Inherits="requestXpress.ProcessRequest" %>
<html>
<body>
<script>
var ChangeRequestID = '<%# ChangeRequestID %>';
var EnvironmentRS = '<%# HttpUtility.JavaScriptStringEncode(EnvironmentRS) %>';
var EventProcessRS = '<%# HttpUtility.JavaScriptStringEncode(EventProcessRS) %>';
var EventHistoryRS = '<%# HttpUtility.JavaScriptStringEncode(EventHistoryRS) %>';
var DocumentRS = '<%# HttpUtility.JavaScriptStringEncode(DocumentRS) %>';
<%# ChangeRequestDetail %>
<%# LU_Process %>
<%# OutcomeList %>
</script>
</body>
</html>
