<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.GanttRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Gantt chart</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Gantt chart</h3>
<asp:ValidationSummary id="vsSumm" runat="server" />
<table class="filter"><tr>
<td><asp:RadioButton id="rbGanttChart" GroupName="rtype" Text="Project Gantt chart" Checked="true" runat="server" /> <asp:RadioButton id="rbActivityByUser" GroupName="rtype" Text="Activity by user" runat="server" /></td>
<td>Project <asp:DropDownList id="listProject" runat="server" />
 <asp:RequiredFieldValidator id="Validator1" ControlToValidate="listProject" ErrorMessage="Select a project." Display="None" runat="server" /></td>
<td>From <jsc:JSCalendarControl id="fromDate" runat="server" /></td><td>To <jsc:JSCalendarControl id="toDate" runat="server" /></td>
<td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Show report" runat="server" /></td></tr></table>
<p><asp:Image id="chart" AlternateText="Gantt chart" runat="server" /></p>
</form></body></html>
