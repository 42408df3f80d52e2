<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TaskNav2" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<%@ Register TagPrefix="zr" Namespace="ZalteRex.Web.GUI" Assembly="ZalteRex.Web.GUI" %>
<html><head><title>Tasks</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Tasks</h1>
<input type="hidden" id="urlBase" runat="server" /><input type="hidden" id="ids" runat="server" />
<table id="tblFilter" class="filter" runat="server">
<tr><td>Project</td><td><asp:DropDownList id="ddlProjects" runat="server" /></td>
<td>Type</td><td><asp:DropDownList id="ddlType" runat="server" /></td>
<td>Status</td><td><asp:DropDownList id="ddlStatus" runat="server" /></td>
<td>Category</td><td><asp:DropDownList id="ddlCategory" runat="server" /></td></tr>
<tr><td>Customer</td><td><asp:DropDownList id="ddlCustomer" runat="server" /></td>
<td>Assigned to</td><td><asp:DropDownList id="ddlAssignedTo" runat="server" /></td>
<td>From</td><td><jsc:JSCalendarControl id="FromD" runat="server" /></td>
<td>To</td><td><jsc:JSCalendarControl id="ToD" runat="server" /></td></tr>
<tr><td>Sort by</td><td><asp:DropDownList id="ddlSortTasks" AutoPostBack="true" runat="server"><asp:ListItem Value="ID">Number</asp:ListItem><asp:ListItem Value="Title">Title</asp:ListItem><asp:ListItem Value="DueDate">Due date</asp:ListItem><asp:ListItem Value="Status">Status</asp:ListItem></asp:DropDownList></td>
<td>Order</td><td><asp:DropDownList id="ddlSortOrder" runat="server"><asp:ListItem Value="0">Ascending</asp:ListItem><asp:ListItem Value="1">Descending</asp:ListItem></asp:DropDownList></td>
<td colspan="4"><asp:ImageButton id="btnRefresh" ImageUrl="images/search.gif" AlternateText="Refresh" runat="server" />
<span id="spanLinearList" runat="server">(flat list)</span><span id="spanShowComplTasks" runat="server"></span></td></tr>
</table>
<p><sc:MyImageButton id="NewTaskButton" ImageUrl="images/tasks.gif" AlternateText="New task" runat="server" />
<sc:MyImageButton id="btnImportCsv" ImageUrl="images/reports.gif" AlternateText="Import CSV" runat="server" />
Copy the checked tasks to <asp:DropDownList id="Projects" runat="server" /> <sc:MyImageButton id="btnCopy" ImageUrl="images/projects.gif" AlternateText="Copy" runat="server" />
<asp:Label id="lblErr" CssClass="err" runat="server" /></p>
<zr:tvTasks id="hgTasks" CssClass="grid" runat="server" />
<table id="tblNoData" class="nodata" runat="server"><tr><td>No tasks.</td></tr></table>
</form>
</body></html>
