<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmClient.aspx.vb" Inherits="requestXpress.FrmClient" %>
<html>
<head><title>Client</title>
<script>
<%# SecurityLevel %>
</script>
</head>
<body>
<form name="ClientFrm">
Country: <select name="CountryCmb"><%# CountryList %></select><br>
Position: <select name="PositionCmb"><%# PositionList %></select><br>
<%# AdminPanel %>
</form>
</body>
</html>
