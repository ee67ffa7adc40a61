<%@ Page Language="vb" AutoEventWireup="false" Codebehind="GetNextID.aspx.vb" Inherits="requestXpress.GetNextID" %>
<html>
<body>
<form id="GetNextIDFrm" method="post" runat="server">
<input type="hidden" id="IDNameRS" runat="server">
<input type="hidden" id="IDValueRS" runat="server">
<input type="hidden" id="ParentWinRS" runat="server">
</form>
</body>
</html>
