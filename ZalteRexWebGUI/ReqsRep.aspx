<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ReqsRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Requests report</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Requests report</h3>
<asp:ValidationSummary id="vsSumm" runat="server" />
<table class="filter"><tr>
<td><asp:RadioButton id="radioButtonReportTypeTime" GroupName="rtype" Text="Time spent" Checked="true" runat="server" /> <asp:RadioButton id="radioButtonReportTypeAllReqs" GroupName="rtype" Text="All requests" runat="server" /></td>
<td>Project <asp:DropDownList id="listProject" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="listProject" ErrorMessage="Select a project." Display="None" runat="server" /></td>
<td>From <jsc:JSCalendarControl id="fromDate" runat="server" /></td><td>To <jsc:JSCalendarControl id="toDate" runat="server" /></td>
<td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Show report" runat="server" /></td></tr></table>
<p class="links"><asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
<p><asp:Label id="labelReportTypeTitle" CssClass="rtitle" runat="server" /> <asp:Label id="labelFor" runat="server" /></p>
<asp:DataGrid id="gridReqs" runat="server" />
</form></body></html>
