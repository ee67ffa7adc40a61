<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveEventFrm.aspx.vb" Inherits="requestXpress.SaveEventFrm" %>
<html>
<body>
<form id="SaveEventForm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" id="ActionType" runat="server">
<input type="hidden" id="LUEventID" runat="server">
<input type="hidden" id="EventEdit" runat="server">
<input type="hidden" name="InitialStatusID">
<input type="hidden" name="InitialLUEventDetailID">
<input type="hidden" name="RSEventDetail">
<input type="hidden" name="RSEventOutcome">
<input type="hidden" name="RSEventNotify">
</form>
</body>
</html>
