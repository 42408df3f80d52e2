<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.LicFail" AutoEventWireup="false" %>
<html><head><title>Licence</title><link rel="stylesheet" href="style.css"></head>
<body>
<table class="notice" align="center">
<tr><td><asp:Image id="Image1" ImageUrl="images/blank.gif" runat="server" /> Version <asp:Label id="lblVer" runat="server" /></td></tr>
<tr><td class="err">
<asp:Label id="lblLicCor" Visible="false" Text="The licence of this installation is missing or not valid." runat="server" />
<asp:Label id="lbl7DayEnd" Visible="false" Text="The trial period has ended." runat="server" />
<asp:Label id="lblTrialEnd" Visible="false" Text="The licence has expired." runat="server" />
</td></tr>
<tr><td>
<asp:HyperLink id="hlReg23Day" Visible="false" Text="Register" NavigateUrl="Default.aspx" runat="server" />
<asp:HyperLink id="hlUpgr2" Visible="false" Text="Upgrade" NavigateUrl="Default.aspx" runat="server" />
<asp:HyperLink id="hlUpgrade" Visible="false" Text="Upgrade" NavigateUrl="Default.aspx" runat="server" />
</td></tr>
</table>
</body></html>
