<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectList" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Projects</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Projects</h1>
<input type="hidden" id="projName" runat="server" /><input type="hidden" id="hProjID" runat="server" /><input type="hidden" id="doDuplicate" runat="server" />
<table class="filter"><tr><td>Customer</td><td><asp:DropDownList id="ddlCustomer" runat="server" /></td>
<td><asp:ImageButton id="btnRefresh" ImageUrl="images/search.gif" AlternateText="Refresh" runat="server" /></td>
<td><sc:MyImageButton id="NewProjectButton" ImageUrl="images/projects.gif" AlternateText="New project" runat="server" /></td>
<td><sc:MyImageButton id="ImportProjectButton" ImageUrl="images/projects_r.gif" AlternateText="Import project" runat="server" /></td></tr></table>
<asp:Label id="lblErr" CssClass="err" runat="server" />
<asp:DataGrid id="ProjectsGrid" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="20" CssClass="grid" runat="server">
<PagerStyle Visible="false" />
<Columns>
<asp:HyperLinkColumn HeaderText="Project" DataTextField="Name" DataNavigateUrlField="ProjectID" DataNavigateUrlFormatString="ProjectDetails.aspx?id={0}" SortExpression="Name" />
<asp:BoundColumn HeaderText="Manager" DataField="ManagerDisplayName" SortExpression="ManagerDisplayName" />
<asp:BoundColumn HeaderText="Status" DataField="StatusName" SortExpression="StatusName" />
<asp:BoundColumn HeaderText="Due" DataField="EstCompletionDate" DataFormatString="{0:d}" SortExpression="EstCompletionDate" />
<asp:BoundColumn HeaderText="% done" DataField="PercentCompleted" SortExpression="PercentCompleted" />
<asp:BoundColumn HeaderText="Customer" DataField="CompanyName" SortExpression="CompanyName" />
<asp:TemplateColumn HeaderText="Open"><ItemTemplate>
<sc:MyImageButton id="btnTaskList" CommandName="taskList" ImageUrl="images/tasks.gif" ToolTip="Tasks" runat="server" />
<sc:MyImageButton id="btnBugList" CommandName="bugList" ImageUrl="images/bugs.gif" ToolTip="Bugs" runat="server" />
<sc:MyImageButton id="btnReqList" CommandName="reqList" ImageUrl="images/requests.gif" ToolTip="Requests" runat="server" />
<asp:HyperLink id="hlMessages" ImageUrl="images/dashboard.gif" ToolTip="Messages" runat="server" />
<asp:HyperLink id="hlAttachments" ImageUrl="images/reports.gif" ToolTip="Attachments" runat="server" />
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Duplicate"><ItemTemplate><asp:ImageButton id="btnDuplicate" ImageUrl="images/projects.gif" AlternateText="Duplicate" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<uc:RichGridPagers id="RichGridPagersProjects" runat="server" />
<table id="nodataTable" class="nodata" runat="server"><tr><td>No projects.</td></tr></table>
</form>
</body></html>
