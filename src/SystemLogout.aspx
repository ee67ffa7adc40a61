<%@ Page Language="vb" AutoEventWireup="false" Codebehind="SystemLogout.aspx.vb" Inherits="requestXpress.SystemLogout" %>
