<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.Default_aspx.AdminLogin" AutoEventWireup="false" %>
<%@ Register TagPrefix="zr" Namespace="ZalteRex.Web.GUI" Assembly="ZalteRex.Web.GUI" %>
<html><head><title>Sign in</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="loginForm" runat="server">
<table class="login" align="center">
<tr><th colspan="2">Sign in</th></tr>
<tr><td>User name</td><td><asp:TextBox id="userName" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="password" TextMode="Password" runat="server" /></td></tr>
<tr><td></td><td><zr:External id="External" Text="Sign in" runat="server" /></td></tr>
<tr><td></td><td><asp:LinkButton id="reset_pass" Text="Forgot your password? Ask your administrator." Enabled="false" runat="server" /></td></tr>
</table>
</form>
</body></html>
