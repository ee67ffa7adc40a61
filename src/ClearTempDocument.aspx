<%@ Page Language="vb" AutoEventWireup="false" Codebehind="ClearTempDocument.aspx.vb" Inherits="requestXpress.ClearTempDocument" %>
