<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.Banner" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<table class="banner" width="100%" cellspacing="0">
<tr><td class="title">ZalteRex <span class="ver">v<asp:Label id="version" runat="server" /></span>
 <a id="hlUpgrade" href="#" visible="false" runat="server">{UPGRADE}</a></td>
<td class="user" align="right"><asp:Label id="userName" runat="server" /> | <a href="DoLogoff.aspx">{LOGOFF}</a>
 <asp:TextBox id="lookFor" Columns="15" runat="server" /><sc:MyImageButton id="findBtn" ImageUrl="images/search.gif" AlternateText="{SEARCH}" CausesValidation="false" runat="server" /></td></tr>
<tr><td colspan="2" class="menu"><div id="menuItem" runat="server"></div><asp:PlaceHolder id="PlaceHolder1" runat="server" /></td></tr>
</table>
