<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.helper_copyTasks" AutoEventWireup="false" %>
<html><head><title>Copy tasks</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="mainForm" runat="server">
<table id="moreInfo" class="notice" runat="server"><tr><td>The copied task is saved. Go on to the next copied task, or stop here.</td></tr>
<tr><td><asp:LinkButton id="lbtnContinue" Text="Next task" runat="server" /> | <asp:LinkButton id="lbtnCancel" Text="Stop" runat="server" /></td></tr></table>
</form>
</body></html>
