<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SpliterBar.aspx.vb" Inherits="requestXpress.SpliterBar" %>
<html><body style="margin:0;background:#ccc"></body></html>
