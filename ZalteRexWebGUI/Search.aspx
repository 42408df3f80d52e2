<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.Search" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="cal" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Search</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="admin.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Search</h2>
<asp:ValidationSummary id="validationSummary" runat="server" /><asp:ValidationSummary id="ValidationSummary1" runat="server" />
<div id="info_message" class="err"></div>
<table class="card">
<tr><td>Find <asp:TextBox id="LookFor" Columns="40" runat="server" />
 <asp:RequiredFieldValidator id="rfvSearchText" ControlToValidate="LookFor" ErrorMessage="Enter the text to find." Display="Dynamic" runat="server" />
 <asp:ImageButton id="GoBtn" ImageUrl="images/btn_search.svg" AlternateText="Search" ToolTip="Search" runat="server" /></td></tr>
<tr><td id="tdAdvanced" runat="server">In
 <asp:CheckBox id="chkProjects" Text="Projects" runat="server" /> <asp:CheckBox id="chkTasks" Text="Tasks" runat="server" />
 <asp:CheckBox id="chkBugs" Text="Bugs" runat="server" /> <asp:CheckBox id="chkRequests" Text="Requests" runat="server" />
 <asp:CheckBox id="chkTE" Text="Time entries" runat="server" /><br>
 <asp:CheckBox id="chkDate" Text="Created from" runat="server" /> <cal:JSCalendarControl id="dtFrom" runat="server" /> to <cal:JSCalendarControl id="dtTo" runat="server" /></td></tr>
</table>
<asp:DataGrid id="Results" AutoGenerateColumns="false" AllowPaging="true" PageSize="20" ShowHeader="false" CssClass="grid" Width="100%" runat="server">
<PagerStyle Mode="NumericPages" />
<Columns><asp:TemplateColumn><ItemTemplate><%# formatTitle((System.Data.DataRowView)Container.DataItem) %><br><%# formatDescription(Convert.ToString(DataBinder.Eval(Container.DataItem, "Description"))) %></ItemTemplate></asp:TemplateColumn></Columns>
</asp:DataGrid>
<table id="nodataTable" visible="false" runat="server"><tr><td>Nothing found.</td></tr></table>
</form></body></html>
