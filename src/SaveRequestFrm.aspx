<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveRequestFrm.vb" Inherits="requestXpress.SaveRequestFrm" %>
<html>
<body>
<form id="SaveRequestForm" method="post" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" id="ActionType" runat="server">
<input type="hidden" id="RecordLockedBy" runat="server">
<input type="hidden" id="RSPrimaryID" runat="server">
<input type="hidden" name="Title">
<input type="hidden" name="RequestTypeID">
<input type="hidden" name="ProjectID">
<input type="hidden" name="VersionID">
<input type="hidden" name="AreaID">
<input type="hidden" name="PriorityID">
<input type="hidden" name="FrequencyID">
<input type="hidden" name="AssignedTo">
<input type="hidden" name="CurrentEventID">
<input type="hidden" name="RSEventProcess">
<input type="hidden" name="RSEnvironment">
<input type="hidden" name="RSEventDetail">
<input type="hidden" name="RSDocument">
</form>
</body>
</html>
