<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveUserOptionFrm.aspx.vb" Inherits="requestXpress.SaveUserOptionFrm" %>
<html>
<body>
<form id="SaveUserOptionForm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" name="UserOptionRS">
<input type="hidden" name="DateFormatValue">
</form>
</body>
</html>
