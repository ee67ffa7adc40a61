<%@ Page Language="vb" AutoEventWireup="false" Codebehind="MainFrm.aspx.vb" Inherits="requestXpress.MainFrm" %>
<html>
<head><title>requestXpress</title></head>
<body style="margin:0">
<div>
<a href="FrmClient.aspx" target="Main">Clients</a> |
<a href="FrmUser.aspx" target="Main">Users</a> |
<a href="FrmUserOption.aspx" target="Main">User options</a> |
<a href="FrmEventMaintenance.aspx" target="Main">Workflow</a> |
<a href="FrmDynamicLookup.aspx" target="Main">Lookups</a> |
<a href="FrmResult.aspx" target="Main">Search</a> |
<a href="DlgApplicationSetting.aspx" target="Main">Settings</a> |
<a href="SystemChangePassword.aspx?isDialog=false" target="Main">Change password</a> |
<a href="SystemLogout.aspx" target="_top">Logout</a>
</div>
<iframe name="Tree" src="projectTreeWinF.aspx" style="width:25%;height:92%;border:0"></iframe><iframe src="SpliterBar.aspx" style="width:4px;height:92%;border:0"></iframe><iframe name="Main" src="Blank.aspx" style="width:74%;height:92%;border:0"></iframe>
</body>
</html>
