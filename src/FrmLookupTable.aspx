<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmLookupTable.aspx.vb" Inherits="requestXpress.FrmLookupTable" %>
<html>
<head><title>Lookup</title>
<script>
var LookupRS = '<%# HttpUtility.JavaScriptStringEncode(LookupRS) %>';
var LookupFieldID = '<%# HttpUtility.JavaScriptStringEncode(LookupFieldID) %>';
</script>
<%# SetFunction %>
</head>
<body>
<form name="LookupTable">
<select name="LookupCmb" size="10"></select>
</form>
</body>
</html>
