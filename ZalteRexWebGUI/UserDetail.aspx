<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.UserDetail" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="ObjectCardMenu" Src="ObjectCardMenu.ascx" %>
<html><head><title>User</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="admin.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>User</h2>
<uc:ObjectCardMenu id="topButtons" runat="server" />
<asp:ValidationSummary id="valSummary" runat="server" />
<table id="removalReason" class="info" runat="server"><tr><td><asp:Label id="lblCantDelete" runat="server" /></td></tr></table>
<table class="card">
<tr><td>User name *</td><td><asp:TextBox id="UserName" MaxLength="50" Text='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].UserName") %>' runat="server" />
 <asp:RequiredFieldValidator id="Requiredfieldvalidator2" ControlToValidate="UserName" ErrorMessage="User name is required." Text="*" runat="server" />
 <asp:CustomValidator id="validateUserName" ControlToValidate="UserName" ErrorMessage="A user with this user name already exists." Text="*" runat="server" /></td></tr>
<tr><td>Display name *</td><td><asp:TextBox id="DisplayName" MaxLength="100" Text='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].DisplayName") %>' runat="server" />
 <asp:RequiredFieldValidator id="rfvDisName" ControlToValidate="DisplayName" ErrorMessage="Display name is required." Text="*" runat="server" />
 <asp:CustomValidator id="validateDisplayName" ControlToValidate="DisplayName" ErrorMessage="A user with this display name already exists." Text="*" runat="server" /></td></tr>
<tr><td>E-mail *</td><td><asp:TextBox id="Email" MaxLength="255" Text='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].Email") %>' runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="Email" ErrorMessage="E-mail is required." Text="*" runat="server" />
 <asp:RegularExpressionValidator id="revEmail" ControlToValidate="Email" ValidationExpression="[^@\s]+@[^@\s]+" ErrorMessage="E-mail is not valid." Text="*" runat="server" />
 <asp:Label id="EmailError" CssClass="err" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="Password" TextMode="Password" runat="server" />
 <asp:RequiredFieldValidator id="validatePwd" ControlToValidate="Password" ErrorMessage="Password is required." Text="*" runat="server" /></td></tr>
<tr><td>Confirm password</td><td><asp:TextBox id="ConfirmPassword" TextMode="Password" runat="server" />
 <asp:CompareValidator id="comvPasswords" ControlToValidate="ConfirmPassword" ControlToCompare="Password" ErrorMessage="The passwords differ." Text="*" runat="server" /></td></tr>
<tr><td>Role</td><td><asp:DropDownList id="Roles" DataSource='<%# userEntity.TT_Roles.DefaultView %>' DataTextField="Name" DataValueField="RoleID" SelectedValue='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].RoleID") %>' runat="server" /></td></tr>
<tr><td>Hourly rate *</td><td><asp:TextBox id="HourlyRate" Columns="8" Text='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].HourlyRate", "{0:0.00}") %>' runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator4" ControlToValidate="HourlyRate" ErrorMessage="Hourly rate is required." Text="*" runat="server" />
 <asp:CompareValidator id="CompareValidator1" ControlToValidate="HourlyRate" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Hourly rate must be a number." Text="*" runat="server" />
 <asp:CompareValidator id="CompareValidator2" ControlToValidate="HourlyRate" Operator="GreaterThanEqual" ValueToCompare="0" Type="Currency" ErrorMessage="Hourly rate must not be negative." Text="*" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:RadioButtonList id="UserStatus" RepeatDirection="Horizontal" SelectedValue='<%# DataBinder.Eval(userEntity, "Tables[TT_Users].DefaultView.[0].Enabled") %>' runat="server"><asp:ListItem Value="True">Enabled</asp:ListItem><asp:ListItem Value="False">Disabled</asp:ListItem></asp:RadioButtonList>
 <asp:CustomValidator id="CustomvalidatorVisibility" ErrorMessage="The user's company is inactive; the user can't be enabled." Text="*" runat="server" /></td></tr>
</table>
<table id="Table4" class="card" runat="server"><tr><td>Company</td><td><asp:DropDownList id="CustList" DataSource='<%# AllowedCompanies %>' DataTextField="CompanyName" DataValueField="CustomerID" runat="server" />
 <asp:CustomValidator id="validateCustomer" ErrorMessage="Choose the customer's company." Text="*" runat="server" /></td></tr></table>
<uc:ObjectCardMenu id="bottomButtons" runat="server" />
</form></body></html>
