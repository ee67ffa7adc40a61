<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessRequest.aspx.vb" Inherits="requestXpress.ProcessRequest" %>
<html>
<body>
<script>
var ChangeRequestID = '<%# ChangeRequestID %>';
var EnvironmentRS = '<%# EnvironmentRS %>';
var EventProcessRS = '<%# EventProcessRS %>';
var EventHistoryRS = '<%# EventHistoryRS %>';
var DocumentRS = '<%# DocumentRS %>';
<%# ChangeRequestDetail %>
<%# LU_Process %>
<%# OutcomeList %>
</script>
</body>
</html>
