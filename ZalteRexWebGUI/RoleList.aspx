<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.RoleList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Roles</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Roles</h2>
<asp:Label id="lblErr" CssClass="err" runat="server" />
<table width="100%" cellspacing="0">
<tr><td id="tdNewRole" runat="server"><sc:MyImageButton id="buttonNewRole" ImageUrl="images/btn_new.svg" AlternateText="New role" runat="server" /></td></tr>
<tr><td id="tdRoleList" runat="server">
<asp:DataGrid id="RolesGrid" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="25" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:HyperLinkColumn HeaderText="Role" DataTextField="Name" SortExpression="Name" DataNavigateUrlField="RoleID" DataNavigateUrlFormatString="RoleDetails.aspx?id={0}" />
<asp:BoundColumn HeaderText="Description" DataField="Description" SortExpression="Description" />
<asp:HyperLinkColumn HeaderText="Permissions" Text="Permissions" DataNavigateUrlField="RoleID" DataNavigateUrlFormatString="EditSecurity.aspx?type=1&amp;UserID={0}" />
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichGridPagers2" runat="server" />
<table id="nodataTable" runat="server"><tr><td>No roles.</td></tr></table>
</td></tr></table>
</form></body></html>
