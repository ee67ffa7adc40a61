<%@ Page Language="vb" AutoEventWireup="false" Codebehind="FrmResult.aspx.vb" Inherits="requestXpress.FrmResult" %>
<html>
<head><title>Search result</title>
<script type="text/javascript">
<%# DataLoaded %>
</script>
</head>
<body>
<form id="FrmResult" method="post" runat="server">
<input type="hidden" id="FormSelected" runat="server">
<input name="SearchField">
<input name="SearchCondition">
<input name="SearchValue">
<input name="SearchValue2">
<input type="submit" value="Search">
<%# ResultPanel %>
</form>
</body>
</html>
