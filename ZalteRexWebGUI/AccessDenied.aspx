<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.AccessDenied" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<html><head><title>Access denied</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<p class="err">
<asp:Label id="Label1" Text="Access denied: you have no right to open this page." runat="server" />
<asp:Label id="Label2" Text="Access denied: your account was not found or has no right to this record." runat="server" />
</p>
<p><a href="DoLogoff.aspx">Sign out</a></p>
</form>
</body></html>
