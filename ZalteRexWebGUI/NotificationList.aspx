<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.NotificationList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Notifications</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Notifications of <asp:Label id="labelForProject" runat="server" /></h1>
<p><sc:MyImageButton id="buttonCreateNewNotification" ImageUrl="images/options.gif" AlternateText="New rule" runat="server" />
<sc:MyImageButton id="buttonGoBack" ImageUrl="images/back.png" AlternateText="Back" runat="server" /></p>
<asp:DataGrid id="gridNotif" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid" runat="server"><Columns>
<asp:HyperLinkColumn HeaderText="Rule" DataTextField="Title" DataNavigateUrlField="NotificationID" DataNavigateUrlFormatString="NotificationDetails.aspx?id={0}" SortExpression="Title" />
<asp:TemplateColumn><ItemTemplate><sc:MyImageButton id="buttonDelete" CommandName="DeleteNotification" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<table id="tableNoData" class="nodata" runat="server"><tr><td>No notification rules.</td></tr></table>
<table id="nodataTable" visible="false" runat="server"><tr><td></td></tr></table>
</form>
</body></html>
