<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmDynamicLookup.aspx.vb" Inherits="requestXpress.FrmDynamicLookup" %>
<html>
<head><title>Lookups</title></head>
<body>
<form name="LookupFrm">
<select name="LookupCmb"><%# LookUpList %></select>
</form>
</body>
</html>
