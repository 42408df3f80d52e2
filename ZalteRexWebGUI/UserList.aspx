<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.UserList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Users</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Users</h3>
<table width="100%">
<tr><td id="tdUserList" runat="server">
<asp:DataGrid id="UsersGrid" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="20" runat="server">
<PagerStyle Visible="false" />
<Columns>
<asp:HyperLinkColumn HeaderText="Name" DataTextField="DisplayName" DataNavigateUrlField="UserID" DataNavigateUrlFormatString="UserDetail.aspx?id={0}" SortExpression="DisplayName" />
<asp:BoundColumn HeaderText="Role" DataField="RoleName" SortExpression="RoleName" />
<asp:BoundColumn HeaderText="User name" DataField="UserName" SortExpression="UserName" />
<asp:BoundColumn HeaderText="Status" DataField="Enabled" SortExpression="Enabled" />
<asp:HyperLinkColumn Text="Permissions" DataNavigateUrlField="UserID" DataNavigateUrlFormatString="EditSecurity.aspx?type=2&amp;UserID={0}" />
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichGridPagers2" runat="server" />
<table id="nodataTable" runat="server"><tr><td>No users.</td></tr></table>
</td></tr>
<tr id="tdSingleUser" runat="server"><td>This licence is for one user.</td></tr>
<tr><td id="tdNewUser" runat="server"><sc:MyImageButton id="NewUserButton" ImageUrl="images/btn_new.svg" AlternateText="New user" runat="server" /></td></tr>
<tr><td><asp:Label id="labelUsersCount" runat="server" /></td></tr>
</table>
</form>
</body></html>
