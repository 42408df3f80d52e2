<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.RoleDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="ObjectCardMenu" Src="ObjectCardMenu.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="de" Namespace="DescriptionEditor" Assembly="DescriptionEditor" %>
<html><head><title>Role</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="admin.js"></script></head>
<body id="pageBody" runat="server"><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Role</h2>
<uc:ObjectCardMenu id="topButtons" runat="server" />
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<input type="hidden" id="doSaveStatus" runat="server" />
<table id="assigneeTable" class="info" runat="server">
<tr id="trCantRemoveBuiltin" runat="server"><td>This is a built-in role; it can't be removed.</td></tr>
<tr id="trCantRemoveHasUsers" runat="server"><td>Users have this role; it can't be removed.</td></tr>
<tr id="trNewRoleInfo" runat="server"><td>The new role starts with the permissions of the role chosen below.</td></tr>
</table>
<table id="Table11" class="card" runat="server">
<tr><td>Name *</td><td><asp:TextBox id="roleName" MaxLength="100" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_Roles].DefaultView.[0].Name") %>' runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="roleName" ErrorMessage="Name is required." Text="*" runat="server" />
 <asp:CustomValidator id="validateRoleName" ControlToValidate="roleName" ErrorMessage="A role with this name already exists." Text="*" runat="server" /></td></tr>
<tr><td>Hourly rate *</td><td><asp:TextBox id="HourlyRate" Columns="8" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_Roles].DefaultView.[0].HourlyRate", "{0:0.00}") %>' runat="server" />
 <asp:RequiredFieldValidator id="rqfRate" ControlToValidate="HourlyRate" ErrorMessage="Hourly rate is required." Text="*" runat="server" />
 <asp:RangeValidator id="rvfRate" ControlToValidate="HourlyRate" Type="Currency" MinimumValue="0" MaximumValue="1000000" ErrorMessage="Hourly rate must be a number from 0 to 1000000." Text="*" runat="server" /></td></tr>
<tr id="trCopyPerm" runat="server"><td>Copy permissions from</td><td><asp:DropDownList id="ddlCopyPerm" runat="server" /></td></tr>
<tr><td>Permissions</td><td id="tdRight" runat="server">
 <asp:HyperLink id="hlViewPermissions" NavigateUrl="javascript:showPanel('permissionPane')" Text="View" runat="server" />
 <asp:HyperLink id="HyperLink1" NavigateUrl='<%# "EditSecurity.aspx?type=1&UserID=" + objectId %>' Text="Edit" runat="server" /></td></tr>
<tr><td valign="top">Description *</td><td><de:Editor id="description" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_Roles].DefaultView.[0].Description") %>' runat="server" />
 <asp:CustomValidator id="customValidator_Description" ErrorMessage="Description is required." Text="*" runat="server" /></td></tr>
</table>
<sc:PopupPanel id="permissionPane" runat="server">
<table id="Table5" runat="server"><tr><td align="right"><asp:HyperLink id="hlClosePane" NavigateUrl="javascript:hidePanel('permissionPane')" Text="Close" runat="server" /></td></tr>
<tr><td><iframe id="perm" width="600" height="400" frameborder="0" src='<%# "helper_permView.aspx?type=1&id=" + objectId %>' runat="server"></iframe></td></tr></table>
</sc:PopupPanel>
<sc:PopupPanel id="PopupPanel1" runat="server" />
<uc:ObjectCardMenu id="bottomButtons" runat="server" />
</form></body></html>
