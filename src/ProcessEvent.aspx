<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessEvent.aspx.vb" Inherits="requestXpress.ProcessEvent" %>
<html>
<body>
<script>
var LUEventID = '<%# LUEventID %>';
var EventStr = '<%# EventStr %>';
var InitialStatusID = '<%# InitialStatusID %>';
var InitialLUEventDetailID = '<%# InitialLUEventDetailID %>';
var EventDetailRS = '<%# EventDetailRS %>';
var EventOutcomeRS = '<%# EventOutcomeRS %>';
var EventNotificationRS = '<%# EventNotificationRS %>';
</script>
</body>
</html>
