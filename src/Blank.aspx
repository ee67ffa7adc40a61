<%@ Page Language="vb" AutoEventWireup="false" Codebehind="Blank.aspx.vb" Inherits="requestXpress.Blank" %>
<html><body></body></html>
