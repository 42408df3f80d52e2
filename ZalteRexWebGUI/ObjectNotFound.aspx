<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ObjectNotFound" AutoEventWireup="false" %>
<html><head><title>Object not found</title><link rel="stylesheet" href="style.css"></head>
<body>
<p class="err">The requested object was not found. It may have been deleted.</p>
<table id="moreInfo" class="notice" runat="server">
<tr><td>Type</td><td><asp:Label id="EntityLbl" runat="server" /></td></tr>
<tr><td>ID</td><td><asp:Label id="IDlbl" runat="server" /></td></tr>
<tr><td>Mapper</td><td><asp:Label id="mapperLbl" runat="server" /></td></tr>
<tr><td>Stack</td><td><asp:Label id="stackLbl" runat="server" /></td></tr>
</table>
<p><a href="Default.aspx">Start page</a></p>
</body></html>
