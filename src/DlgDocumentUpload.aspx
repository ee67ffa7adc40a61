<%@ Page Language="vb" AutoEventWireup="false" Codebehind="DlgDocumentUpload.aspx.vb" Inherits="requestXpress.DlgDocumentUpload" %>
<html>
<head><title>Upload document</title></head>
<body>
<form id="DlgDocumentUpload" method="post" enctype="multipart/form-data" runat="server">
<input type="file" id="UploadFile" runat="server">
<asp:Button id="Submit" runat="server" Text="Upload"></asp:Button>
<input type="hidden" id="Flag" runat="server">
<input type="hidden" id="UserID" runat="server">
<input type="hidden" id="TempDocumentID" runat="server">
<input type="hidden" id="DocumentName" runat="server">
</form>
</body>
</html>
