<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectsRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Project reports</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script></head>
<body><form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Project reports</h3>
<table class="form">
<tr><td>Report</td><td><asp:RadioButtonList id="listReportType" runat="server">
<asp:ListItem Value="1" Selected="True">Summary</asp:ListItem><asp:ListItem Value="2">Detailed</asp:ListItem><asp:ListItem Value="3">Task list</asp:ListItem>
<asp:ListItem Value="4">Tasks due within the days below</asp:ListItem><asp:ListItem Value="5">Delayed tasks</asp:ListItem><asp:ListItem Value="6">Project manager summary (user below)</asp:ListItem>
<asp:ListItem Value="7">Estimated against actual</asp:ListItem><asp:ListItem Value="8">Tasks of the user below</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>Project</td><td><asp:DropDownList id="listProject" runat="server" /></td></tr>
<tr><td>From</td><td><jsc:JSCalendarControl id="fromDate" runat="server" /></td></tr>
<tr><td>To</td><td><jsc:JSCalendarControl id="toDate" runat="server" /></td></tr>
<tr><td>User</td><td><asp:DropDownList id="listUser" runat="server" /></td></tr>
<tr><td>Days</td><td><asp:TextBox id="textDays" Text="7" Columns="4" runat="server" /></td></tr>
<tr><td></td><td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Apply" runat="server" /></td></tr>
</table>
<p><asp:HyperLink id="hlPrintReport" Text="Show report" Target="_blank" runat="server" /> | <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
</form></body></html>
