<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ProcessDocumentUpload.aspx.vb" Inherits="requestXpress.ProcessDocumentUpload" %>
<html><body></body></html>
