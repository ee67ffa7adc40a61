<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DlgApplicationSetting.aspx.vb" Inherits="requestXpress.DlgApplicationSetting" %>
<html>
<head><title>Application Setting</title></head>
<body <%# Initialise %>>
<form id="ApplicationSettingFrm" method="post" runat="server">
SMTP Server: <input type="text" id="SMTPServerEdit" runat="server"><br>
From Email Address: <input type="text" id="FromEmailAddressEdit" runat="server"><br>
<input type="submit" value="  Save  " class="ActionBtn">
</form>
</body>
</html>
