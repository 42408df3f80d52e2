<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TaskDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="ObjectCardMenu" Src="ObjectCardMenu.ascx" %>
<%@ Register TagPrefix="uc" TagName="UploadControl" Src="UploadControl.ascx" %>
<%@ Register TagPrefix="uc" TagName="WflHistory" Src="WflHistory.ascx" %>
<%@ Register TagPrefix="uc" TagName="CustomFields" Src="customfieldsctrl.ascx" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<%@ Register TagPrefix="de" Namespace="DescriptionEditor" Assembly="DescriptionEditor" %>
<html><head><title>Task</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body id="pageBody" runat="server">
<form id="mainForm" enctype="multipart/form-data" runat="server">
<uc:Banner id="Banner1" runat="server" />
<span id="mainPageTitle" style="display:none" runat="server"></span>
<h1><asp:Label id="pgTitle" runat="server" /> <asp:Label id="taskIDLbl" Text="#" runat="server" /><asp:Label id="taskID" Text='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "TaskID") %>' runat="server" /></h1>
<p class="info"><asp:Label id="infoMsg" runat="server" /></p>
<uc:ObjectCardMenu id="topButtons" runat="server" />
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<table id="tblCompleted" visible="false" runat="server"><tr><td class="err"><asp:Label id="completeReason" runat="server" /></td></tr></table>
<input type="hidden" id="doSaveStatus" runat="server" />
<table id="taskDetailsTable" class="card" runat="server">
<tr><td>Type</td><td><asp:DropDownList id="taskType" AutoPostBack="true" runat="server"><asp:ListItem Value="1">Task</asp:ListItem><asp:ListItem Value="2">Bug</asp:ListItem><asp:ListItem Value="3">Request</asp:ListItem></asp:DropDownList></td></tr>
<tr><td>Title</td><td><asp:TextBox id="taskTitle" Text='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "Title") %>' Columns="60" MaxLength="255" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="taskTitle" ErrorMessage="Enter a title." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator></td></tr>
<tr><td>Project</td><td><asp:DropDownList id="projectList" AutoPostBack="true" DataSource='<%# taskSchema.TT_Projects %>' DataTextField="Name" DataValueField="ProjectID" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator3" ControlToValidate="projectList" InitialValue="0" ErrorMessage="Choose a project." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator></td></tr>
<tr><td id="elementParentTitle" runat="server">Parent task</td><td id="elementParent" runat="server"><asp:DropDownList id="parentTask" runat="server" /></td></tr>
<tr><td id="elementBugTypeTitle" runat="server">Bug type</td><td id="elementBugType" runat="server"><asp:DropDownList id="bugType" DataSource='<%# taskSchema.DD_BugTypes %>' DataTextField="Name" DataValueField="Number" runat="server" /></td></tr>
<tr><td id="elementCategoryTitle" runat="server">Category</td><td id="elementCategory" runat="server"><asp:DropDownList id="catList" DataSource='<%# taskSchema.TT_Categories %>' DataTextField="Name" DataValueField="CategoryID" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:DropDownList id="statusList" DataSource='<%# Statuses %>' DataTextField="StatusName" DataValueField="Number" runat="server" /></td></tr>
<tr><td>Priority</td><td><asp:DropDownList id="priorityList" DataSource='<%# taskSchema.DD_Priorities %>' DataTextField="Name" DataValueField="Number" runat="server" /></td></tr>
<tr><td id="elementStartDateTitle" runat="server">Start</td><td id="elementStartDate" runat="server"><jsc:JSCalendarControl id="startDate" Date='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "StartDate", "{0:d}") %>' runat="server" /></td></tr>
<tr><td id="elementEndDateTitle" runat="server">Due</td><td id="elementEndDate" runat="server"><jsc:JSCalendarControl id="endDate" Date='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "EstCompletionDate", "{0:d}") %>' runat="server" />
<asp:CustomValidator id="customValidatorDates" ErrorMessage="The start date is after the due date." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
<tr><td id="elementEstDurTitle" runat="server">Duration (h)</td><td id="elementEstDur" runat="server"><asp:TextBox id="estDuration" Text='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "EstDuration", "{0:0.##}") %>' Columns="8" runat="server" />
<asp:RegularExpressionValidator id="regexpValidatorDuration" ControlToValidate="estDuration" ValidationExpression="\d{0,7}([.,]\d{1,2})?" ErrorMessage="Enter the duration as a number." Display="Dynamic" runat="server">*</asp:RegularExpressionValidator></td></tr>
<tr><td id="elementProgressTitle" runat="server">% done</td><td id="elementProgress" runat="server"><asp:TextBox id="taskProgress" Text='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "PercentCompleted") %>' Columns="4" runat="server" />
<asp:RangeValidator id="rvPercentCompl" ControlToValidate="taskProgress" Type="Integer" MinimumValue="0" MaximumValue="100" ErrorMessage="Percent done is 0 to 100." Display="Dynamic" runat="server">*</asp:RangeValidator></td></tr>
<tr><td>Description</td><td><de:Editor id="description" Text='<%# DataBinder.Eval(taskSchema.Tables["vwTasks"].DefaultView[0], "Description") %>' runat="server" /><asp:CustomValidator id="customValidator_Description" ErrorMessage="The description holds tags that are not allowed." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
<tr><td>Assigned to</td><td><asp:PlaceHolder id="plAssignees" runat="server">
<asp:DataGrid id="dgAss" AutoGenerateColumns="false" ShowHeader="false" DataSource='<%# taskSchema.TT_Users.DefaultView %>' DataKeyField="UserID" runat="server"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chkUser" Checked='<%# getAssigneeState("checked", (System.Data.DataRowView)Container.DataItem) %>' Enabled='<%# getAssigneeState("enabled", (System.Data.DataRowView)Container.DataItem) %>' Text='<%# DataBinder.Eval(Container.DataItem, "DisplayName") %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid></asp:PlaceHolder>
<asp:CustomValidator id="AssignedValidator" ErrorMessage="Choose who does it." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
</table>
<table id="tblBilling" class="card" runat="server"><tr><td><asp:CheckBox id="chkBillable" Text="Billable" onclick="toggleBillingOptions()" runat="server" />
<asp:RadioButton id="rbtnHourly" GroupName="billtype" Checked="true" Text="Hourly rate" runat="server" /> <asp:RadioButton id="rbtnFixed" GroupName="billtype" Text="Fixed cost" runat="server" />
<asp:TextBox id="Amount" Columns="8" Text="0" runat="server" /><asp:RequiredFieldValidator id="rfvAmount" ControlToValidate="Amount" ErrorMessage="Enter an amount." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator><asp:RangeValidator id="cvAmount" ControlToValidate="Amount" Type="Currency" MinimumValue="0" MaximumValue="100000000" ErrorMessage="Enter the amount as a number." Display="Dynamic" runat="server">*</asp:RangeValidator></td></tr></table>
<p><asp:HyperLink id="viewMsgBoard" Text="Messages" runat="server" /></p>
<uc:CustomFields id="custFields" runat="server" />
<uc:UploadControl id="Uploader" runat="server" />
<uc:WflHistory id="wflHistory" runat="server" />
<p><asp:HyperLink id="viewMsgBoard_2" Text="Messages" runat="server" /></p>
<uc:ObjectCardMenu id="bottomButtons" runat="server" />
</form>
</body></html>
