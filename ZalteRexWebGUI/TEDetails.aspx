<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TEDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="ObjectCardMenu" Src="ObjectCardMenu.ascx" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Time entry</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script></head>
<body id="pageBody" runat="server">
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Time entry</h3>
<uc:ObjectCardMenu id="topButtons" runat="server" />
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<table class="form">
<tr><td>User</td><td><asp:Label id="EntryUser" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_Users].DefaultView.[0].DisplayName") %>' runat="server" /></td></tr>
<tr><td>Project</td><td><asp:DropDownList id="ProjectList" AutoPostBack="true" DataSource='<%# entryRec %>' DataMember="TT_Projects" DataTextField="Name" DataValueField="ProjectID" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="ProjectList" ErrorMessage="Select a project." Display="None" runat="server" /></td></tr>
<tr><td>Task</td><td><asp:DropDownList id="TaskList" DataSource='<%# entryRec %>' DataMember="TT_Tasks" DataTextField="Title" DataValueField="TaskID" runat="server" />
 <asp:RequiredFieldValidator id="Requiredfieldvalidator3" ControlToValidate="TaskList" ErrorMessage="Select a task." Display="None" runat="server" /></td></tr>
<tr><td>Date</td><td><jsc:JSCalendarControl id="EntryDate" Date='<%# DataBinder.Eval(entryRec, "Tables[TT_EntryLog].DefaultView.[0].EntryDate", "{0:d}") %>' runat="server" /></td></tr>
<tr><td>Hours</td><td><asp:TextBox id="Duration" Columns="6" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_EntryLog].DefaultView.[0].Duration") %>' runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator5" ControlToValidate="Duration" ErrorMessage="Enter the hours." Display="None" runat="server" />
 <asp:CompareValidator id="DurationCompareValidator" ControlToValidate="Duration" Operator="DataTypeCheck" Type="Double" ErrorMessage="Hours must be a number." Display="None" runat="server" />
 <asp:RangeValidator id="RangeValidator1" ControlToValidate="Duration" Type="Double" MinimumValue="0" MaximumValue="24" ErrorMessage="Hours must be 0 to 24." Display="None" runat="server" /></td></tr>
<tr><td>Description</td><td><asp:TextBox id="Description" TextMode="MultiLine" Columns="50" Rows="3" Text='<%# DataBinder.Eval(entryRec, "Tables[TT_EntryLog].DefaultView.[0].Description") %>' runat="server" />
 <asp:RequiredFieldValidator id="Requiredfieldvalidator1" ControlToValidate="Description" Enabled="false" ErrorMessage="Enter a description." Display="None" runat="server" /></td></tr>
</table>
<uc:ObjectCardMenu id="bottomButtons" runat="server" />
</form></body></html>
