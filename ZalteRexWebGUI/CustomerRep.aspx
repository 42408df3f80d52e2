<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomerRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Customer report</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Customer report</h3>
<asp:ValidationSummary id="vsSumm" runat="server" />
<table class="filter"><tr>
<td><asp:RadioButton id="radioButtonReportTypeProjectSummary" GroupName="rtype" Text="Summary" Checked="true" runat="server" />
 <asp:RadioButton id="radioButtonReportDetailedTS" GroupName="rtype" Text="Detailed" runat="server" />
 <asp:RadioButton id="radioButtonReportTypeDetailedTS" GroupName="rtype2" Visible="false" runat="server" /></td>
<td>Project <asp:DropDownList id="listProject" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="listProject" ErrorMessage="Select a project." Display="None" runat="server" /></td>
<td>From <jsc:JSCalendarControl id="fromDate" runat="server" /></td><td>To <jsc:JSCalendarControl id="toDate" runat="server" /></td>
<td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Show report" runat="server" /></td></tr></table>
<p class="links"><asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
<p><asp:Label id="labelReportTypeTitle" CssClass="rtitle" runat="server" /> <asp:Label id="labelFor" runat="server" /></p>
<table id="tableList" runat="server"><tr><td><asp:DataGrid id="grid1" runat="server" /><br><asp:DataGrid id="grid2" runat="server" /></td></tr></table>
<table id="tableNoData" runat="server"><tr><td>No data for this report.</td></tr></table>
</form></body></html>
