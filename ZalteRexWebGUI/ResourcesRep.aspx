<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ResourcesRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Resources report</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Resources report</h3>
<asp:ValidationSummary id="vsSumm" runat="server" />
<table id="tableSelector" class="filter" runat="server"><tr>
<td><asp:RadioButton id="rbReportTypeSummary" GroupName="rtype" Text="Summary" Checked="true" runat="server" /> <asp:RadioButton id="rbTypeReportDetailed" GroupName="rtype" Text="Detailed" runat="server" /></td>
<td><table id="assigneeTable" runat="server"><tr><td><asp:Label id="Person" Text="Person" runat="server" /> <asp:DropDownList id="listUser" runat="server" />
 <asp:RequiredFieldValidator id="validatorUserList" ControlToValidate="listUser" ErrorMessage="Select a person." Display="None" runat="server" /></td></tr></table></td>
<td>From <jsc:JSCalendarControl id="fromDate" runat="server" /></td><td>To <jsc:JSCalendarControl id="toDate" runat="server" /></td>
<td><asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="listUser" ErrorMessage="Select a person." Display="None" runat="server" /></td>
<td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Show report" runat="server" /></td></tr></table>
<p class="links"><asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
<p><asp:Label id="labelTitle" CssClass="rtitle" runat="server" /> <asp:Label id="labelFor" runat="server" /></p>
<asp:DataGrid id="grid1" runat="server" /><br><asp:DataGrid id="grid2" runat="server" />
<table id="tableNoData" runat="server"><tr><td>No data for this report.<asp:PlaceHolder id="noUsers" runat="server"> No user has time entries.</asp:PlaceHolder></td></tr></table>
</form></body></html>
