<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TimeEntry" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Time log</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body id="pageBody" runat="server">
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Log time</h3>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<table class="form">
<tr><td>Project</td><td><asp:DropDownList id="ProjectList" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="ProjectList" ErrorMessage="Select a project." Display="None" runat="server" /></td></tr>
<tr><td>Task</td><td><asp:DropDownList id="TaskList" runat="server" /><input type="hidden" id="TaskValue" runat="server" />
 <asp:CustomValidator id="reqTask" ErrorMessage="Select a task." Display="None" runat="server" />
 <asp:RequiredFieldValidator id="Requiredfieldvalidator4" ControlToValidate="TaskList" ErrorMessage="Select a task." Display="None" Enabled="false" runat="server" /></td></tr>
<tr><td>Date</td><td><jsc:JSCalendarControl id="DaysPicker" runat="server" /><asp:DropDownList id="Days" Visible="false" runat="server" /></td></tr>
<tr><td>Hours</td><td><asp:TextBox id="Hours" Columns="6" runat="server" />
 <asp:RequiredFieldValidator id="Requiredfieldvalidator1" ControlToValidate="Hours" ErrorMessage="Enter the hours." Display="None" runat="server" />
 <asp:CompareValidator id="CompareValidator1" ControlToValidate="Hours" Operator="DataTypeCheck" Type="Double" ErrorMessage="Hours must be a number." Display="None" runat="server" />
 <asp:RangeValidator id="RangeValidator1" ControlToValidate="Hours" Type="Double" MinimumValue="0" MaximumValue="24" ErrorMessage="Hours must be more than 0 and at most 24." Display="None" runat="server" />
 <asp:CustomValidator id="cvHoursPositive" ControlToValidate="Hours" ErrorMessage="Hours must be more than 0." Display="None" runat="server" /></td></tr>
<tr><td>% completed</td><td><asp:TextBox id="tbPercent" Columns="4" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator3" ControlToValidate="tbPercent" ErrorMessage="Enter the percent completed." Display="None" runat="server" />
 <asp:CompareValidator id="Comparevalidator3" ControlToValidate="tbPercent" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Percent must be a whole number." Display="None" runat="server" />
 <asp:RangeValidator id="Rangevalidator3" ControlToValidate="tbPercent" Type="Integer" MinimumValue="0" MaximumValue="100" ErrorMessage="Percent must be 0 to 100." Display="None" runat="server" />
 <asp:CheckBox id="TaskCompleted" Visible="false" runat="server" /></td></tr>
<tr><td>Description</td><td><asp:TextBox id="Description" TextMode="MultiLine" Columns="50" Rows="3" runat="server" /></td></tr>
<tr><td></td><td><sc:MyImageButton id="btnAddEntry" ImageUrl="images/time_log.gif" AlternateText="Add entry" runat="server" /></td></tr>
</table>
<h3>Time entries</h3>
<div id="info_message" class="err" style="display:none"></div>
<table class="filter"><tr>
<td>User <asp:DropDownList id="userList" runat="server" /></td>
<td>From <jsc:JSCalendarControl id="periodStart" runat="server" /></td>
<td>To <jsc:JSCalendarControl id="periodEnd" runat="server" /></td>
<td><sc:MyImageButton id="btnRefresh" ImageUrl="images/search.gif" AlternateText="Show" CausesValidation="false" runat="server" /></td></tr></table>
<asp:DataGrid id="TimeEntryGrid" AutoGenerateColumns="false" AllowSorting="true" DataKeyField="EntryLogID" CssClass="list" runat="server">
<HeaderStyle CssClass="header" /><AlternatingItemStyle CssClass="altitem" />
<Columns>
<asp:BoundColumn DataField="EntryDate" SortExpression="EntryDate" HeaderText="Date" DataFormatString="{0:d}" />
<asp:BoundColumn DataField="ProjectName" SortExpression="ProjectName" HeaderText="Project" />
<asp:BoundColumn DataField="TaskTitle" SortExpression="TaskTitle" HeaderText="Task" />
<asp:BoundColumn DataField="CategoryName" SortExpression="CategoryName" HeaderText="Category" />
<asp:BoundColumn DataField="Duration" SortExpression="Duration" HeaderText="Hours" />
<asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="EnteredByName" SortExpression="EnteredByName" HeaderText="User" />
<asp:HyperLinkColumn Text="Edit" DataNavigateUrlField="EntryLogID" DataNavigateUrlFormatString="TEDetails.aspx?id={0}" />
<asp:ButtonColumn Text="Delete" CommandName="Delete" />
<asp:TemplateColumn HeaderText="Billable"><ItemTemplate><asp:CheckBox id="chkBillable" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<table id="nodataTable" runat="server"><tr><td>No time entries in this period.</td></tr></table>
<p><asp:LinkButton id="UpdateBillableBtn" Text="Save billable marks" CausesValidation="false" runat="server" /></p>
<p><asp:Label id="summText" runat="server" />: <asp:Label id="summValue" runat="server" /> h<br>
<asp:Image id="TimeGraph" AlternateText="Hours" runat="server" /></p>
</form></body></html>
