<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SaveClientFrm.aspx.vb" Inherits="requestXpress.SaveClientFrm" %>
<html>
<body>
<form id="SaveClientFrm" method="post" runat="server">
<input type="hidden" id="RSPrimaryID" runat="server">
<input type="hidden" id="RecordLockedBy" runat="server">
<input type="hidden" id="ClientName" runat="server">
<input type="hidden" id="ActionType" runat="server">
<input type="hidden" id="Flag" runat="server">
<input type="hidden" name="ClientID">
<input type="hidden" name="PhoneNumber">
<input type="hidden" name="FaxNumber">
<input type="hidden" name="EmailAddress">
<input type="hidden" name="WebAddress">
<input type="hidden" name="MailingAddress">
<input type="hidden" name="BillingAddress">
<input type="hidden" name="ClientAddressRS">
<input type="hidden" name="ClientContactRS">
</form>
</body>
</html>
