<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SystemChangePassword.aspx.vb" Inherits="requestXpress.SystemChangePassword" %>
<html>
<head><title>Change Password</title></head>
<body>
<form id="ChangePasswordFrm" method="post" runat="server">
<table>
<%# Msgs %>
<tr><td>User Name: <asp:Label id="UsernameLbl" runat="server" /></td></tr>
<tr><td>Old Password: <asp:TextBox id="OldPasswordEdit" TextMode="Password" runat="server" /></td></tr>
<tr><td>New Password: <asp:TextBox id="NewPasswordEdit" TextMode="Password" runat="server" /></td></tr>
<tr><td>Verify Password: <asp:TextBox id="VerifyPasswordEdit" TextMode="Password" runat="server" /></td></tr>
<tr><td><asp:Label id="ErrorLbl" runat="server" /></td></tr>
<tr><td><input type="submit" value="  OK  " class="ActionBtn"> <%# ActionBtn %></td></tr>
</table>
</form>
<%# lScript %>
</body>
</html>
