<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveDynamicLookup.aspx.vb" Inherits="requestXpress.SaveDynamicLookup" %>
<html>
<body>
<form id="SaveDynamicLookup" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" name="LookupID">
<input type="hidden" name="LookupRS">
</form>
</body>
</html>
