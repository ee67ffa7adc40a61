<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessEvent.aspx.vb" Inherits="requestXpress.ProcessEvent" %>
<html>
<body>
<script>
var LUEventID = '<%# LUEventID %>';
var EventStr = '<%# HttpUtility.JavaScriptStringEncode(EventStr) %>';
var InitialStatusID = '<%# InitialStatusID %>';
var InitialLUEventDetailID = '<%# InitialLUEventDetailID %>';
var EventDetailRS = '<%# HttpUtility.JavaScriptStringEncode(EventDetailRS) %>';
var EventOutcomeRS = '<%# HttpUtility.JavaScriptStringEncode(EventOutcomeRS) %>';
var EventNotificationRS = '<%# HttpUtility.JavaScriptStringEncode(EventNotificationRS) %>';
</script>
</body>
</html>
