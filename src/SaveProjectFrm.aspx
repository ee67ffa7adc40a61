<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveProjectFrm.aspx.vb" Inherits="requestXpress.SaveProjectFrm" %>
<html>
<body>
<form id="SaveProjectFrm" method="post" runat="server">
<input type="hidden" id="RSPrimaryID" runat="server">
<input type="hidden" id="RecordLockedBy" runat="server">
<input type="hidden" id="ProjectName" runat="server">
<input type="hidden" id="ActionType" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" name="ProjectType">
<input type="hidden" name="Description">
<input type="hidden" name="ClientRS">
<input type="hidden" name="AreaRS">
<input type="hidden" name="VersionRS">
<input type="hidden" name="ContactRS">
<input type="hidden" name="UserRS">
<input type="hidden" name="DocumentRS">
</form>
</body>
</html>
