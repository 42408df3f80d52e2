<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomerList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Customers</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Customers</h2>
<asp:ValidationSummary id="valSummary" runat="server" />
<asp:DataGrid id="dgCustomers" AutoGenerateColumns="false" DataKeyField="CustomerID" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" />
<Columns>
<asp:BoundColumn HeaderText="Company" DataField="CompanyName" />
<asp:TemplateColumn HeaderText="Status"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Status").Equals(true) ? "Active" : "Disabled" %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" />
 <asp:Button id="btnStatus" CommandName="Status" Text='<%# DataBinder.Eval(Container.DataItem, "Status").Equals(true) ? "Disable" : "Enable" %>' CausesValidation="false" runat="server" /> </ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<table id="nodataTable" runat="server"><tr><td>No customers.</td></tr></table>
<h3>Customer details</h3>
<table class="card">
<tr><td>Company *</td><td><asp:TextBox id="CompanyName" MaxLength="255" runat="server" />
 <asp:RequiredFieldValidator id="rfvCompanyName" ControlToValidate="CompanyName" ErrorMessage="Company name is required." Text="*" runat="server" /></td></tr>
<tr><td>Address</td><td><asp:TextBox id="Address1" MaxLength="255" runat="server" /></td></tr>
<tr><td></td><td><asp:TextBox id="Address2" MaxLength="255" runat="server" /></td></tr>
<tr><td>City</td><td><asp:TextBox id="City" MaxLength="100" runat="server" /></td></tr>
<tr><td>State</td><td><asp:TextBox id="State" MaxLength="100" runat="server" /></td></tr>
<tr><td>ZIP</td><td><asp:TextBox id="ZIP" MaxLength="50" runat="server" /></td></tr>
<tr><td>Country</td><td><asp:TextBox id="Country" MaxLength="100" runat="server" /></td></tr>
<tr><td>Phone</td><td><asp:TextBox id="Phone1" MaxLength="50" runat="server" /></td></tr>
<tr><td>Phone 2</td><td><asp:TextBox id="Phone2" MaxLength="50" runat="server" /></td></tr>
<tr><td>Fax</td><td><asp:TextBox id="Fax" MaxLength="50" runat="server" /></td></tr>
<tr><td>Hourly rate</td><td><asp:TextBox id="HourlyRate" Columns="8" runat="server" />
 <asp:CompareValidator id="cvHourlyRate" ControlToValidate="HourlyRate" Operator="DataTypeCheck" Type="Double" ErrorMessage="The hourly rate is not a number." Text="*" runat="server" /></td></tr>
<tr><td>Notes</td><td><asp:TextBox id="Notes" TextMode="MultiLine" Rows="3" Columns="40" runat="server" /></td></tr>
<tr><td></td><td><sc:MyImageButton id="buttonSave" ImageUrl="images/btn_save.svg" AlternateText="Save" runat="server" />
 <sc:MyImageButton id="buttonNew" ImageUrl="images/btn_new.svg" AlternateText="New customer" CausesValidation="false" runat="server" /></td></tr>
</table>
</form></body></html>
