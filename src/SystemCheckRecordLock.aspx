<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SystemCheckRecordLock.aspx.vb" Inherits="requestXpress.SystemCheckRecordLock" %>
<html>
<body>
<form id="CheckRecordLockFrm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" id="FrmName" runat="server">
<input type="hidden" id="RecordLockedBy" runat="server">
</form>
</body>
</html>
