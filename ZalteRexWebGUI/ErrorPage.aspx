<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ErrorPage" AutoEventWireup="false" %>
<html><head><title>Error</title><link rel="stylesheet" href="style.css"></head>
<body>
<table class="notice">
<tr><th>An error occurred</th></tr>
<tr><td class="err"><asp:Label id="Descr" runat="server" /></td></tr>
<tr><td id="tdMoreInfo" runat="server"><a href="javascript:history.back()">Back</a> | <a href="Default.aspx">Start page</a></td></tr>
<tr><td>Version <asp:Label id="lblVer" runat="server" /></td></tr>
</table>
</body></html>
