<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.NotificationError" AutoEventWireup="false" %>
<html><head><title>Notification error</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="mainForm" runat="server">
<p class="err">The changes are saved, but the notification e-mail could not be sent.</p>
<table id="moreInfo" class="notice" runat="server"><tr><td><asp:Label id="lblError" Text="Details:" runat="server" /></td></tr></table>
<table id="copyTasksMsg" class="notice" runat="server"><tr><td><asp:LinkButton id="lbtnContinue" Text="Go on copying tasks" runat="server" /></td></tr></table>
<p><a href="Default.aspx">Start page</a></p>
</form>
</body></html>
