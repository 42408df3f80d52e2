<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.RequestList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Requests</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Requests</h1>
<table class="filter"><tr><td>Project</td><td><asp:DropDownList id="ddlProject" runat="server" /></td>
<td>Status</td><td><asp:DropDownList id="ddlStatus" runat="server" /></td>
<td>Assigned to</td><td><asp:DropDownList id="ddlAssigned" runat="server" /></td>
<td>Customer</td><td><asp:DropDownList id="ddlCustomer" runat="server" /></td></tr>
<tr><td>From</td><td><jsc:JSCalendarControl id="FromD" runat="server" /></td><td>To</td><td><jsc:JSCalendarControl id="ToD" runat="server" /></td>
<td colspan="4"><sc:MyImageButton id="btnRefresh" ImageUrl="images/search.gif" AlternateText="Refresh" runat="server" /> <sc:MyImageButton id="NewReqBtn" ImageUrl="images/requests.gif" AlternateText="New request" CausesValidation="false" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="ddlProject" Enabled="false" runat="server" /></td></tr></table>
<asp:DataGrid id="dgMyReq" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="20" CssClass="grid" runat="server"><PagerStyle Visible="false" /><Columns>
<asp:HyperLinkColumn HeaderText="Title" DataTextField="Title" DataNavigateUrlField="TaskID" DataNavigateUrlFormatString="TaskDetails.aspx?id={0}" SortExpression="Title" />
<asp:BoundColumn HeaderText="Project" DataField="ProjectTitle" SortExpression="ProjectTitle" />
<asp:BoundColumn HeaderText="Status" DataField="StatusName" SortExpression="StatusName" />
<asp:BoundColumn HeaderText="Assigned to" DataField="AssignedToName" SortExpression="AssignedToName" />
<asp:BoundColumn HeaderText="Due" DataField="EstCompletionDate" DataFormatString="{0:d}" SortExpression="EstCompletionDate" />
<asp:BoundColumn HeaderText="Created" DataField="CreationDate" DataFormatString="{0:d}" SortExpression="CreationDate" />
<asp:TemplateColumn><ItemTemplate><asp:HyperLink id="hlAttachments" ImageUrl="images/reports.gif" ToolTip="Attachments" runat="server" /> <asp:HyperLink id="hlMessages" ImageUrl="images/dashboard.gif" ToolTip="Messages" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<uc:RichGridPagers id="RichGridPagersMyReq" runat="server" />
<table id="nodataTable" class="nodata" runat="server"><tr><td>No requests.</td></tr></table>
</form>
</body></html>
