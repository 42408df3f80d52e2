<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.MultiAccessError" AutoEventWireup="false" %>
<html><head><title>Error</title><link rel="stylesheet" href="style.css"></head>
<body>
<p class="err">Another user changed the same data at the same time. Go back and try again.</p>
<table id="moreInfo" class="notice" runat="server"><tr><td><asp:Label id="lblError" Text="Details:" runat="server" /></td></tr></table>
<p><a href="Default.aspx">Start page</a></p>
</body></html>
