<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SystemLogon.aspx.vb" Inherits="requestXpress.SystemLogon" %>
<html>
<head><title>requestXpress</title></head>
<body onload="document.LoginFrm.TimeOffSet.value = new Date().getTimezoneOffset(); <%# Initialise %>">
<form id="LoginFrm" method="post" runat="server">
<h3>requestXpress</h3>
<table>
<tr><td>User name</td><td><asp:TextBox id="UsernameEdit" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="PasswordEdit" TextMode="Password" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="LogonBtn" Text="Logon" runat="server" /></td></tr>
</table>
<asp:Label id="LogonLbl" runat="server" />
<input type="hidden" id="TimeOffSet" runat="server" />
</form>
</body>
</html>
