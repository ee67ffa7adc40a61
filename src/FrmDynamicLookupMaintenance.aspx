<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmDynamicLookupMaintenance.aspx.vb" Inherits="requestXpress.FrmDynamicLookupMaintenance" %>
<html>
<head><title>Lookups</title></head>
<body>
<form name="LookupFrm">
<select name="LookupCmb"><%# LookUpList %></select>
</form>
</body>
</html>
