<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomReports" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Custom reports</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body><form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Custom reports</h3>
<p><sc:MyImageButton id="buttonCreateNewReport" ImageUrl="images/report_generator_r.gif" AlternateText="New report" runat="server" /> New report</p>
<table id="tableListReports" runat="server"><tr><td>
<asp:DataGrid id="gridReports" AutoGenerateColumns="false" AllowSorting="true" CssClass="list" runat="server"><HeaderStyle CssClass="header" /><Columns>
<asp:BoundColumn DataField="Name" SortExpression="Name" HeaderText="Report" />
<asp:HyperLinkColumn Text="Run" DataNavigateUrlField="TemplateID" DataNavigateUrlFormatString="CustomReportRun.aspx?id={0}" />
<asp:HyperLinkColumn Text="Edit" DataNavigateUrlField="TemplateID" DataNavigateUrlFormatString="CustomReportEdit.aspx?id={0}" />
</Columns></asp:DataGrid></td></tr></table>
<table id="tableNoData" runat="server"><tr><td>No custom reports yet.</td></tr></table>
<table id="nodataTable" visible="false" runat="server"><tr><td></td></tr></table>
<asp:ImageButton id="buttonEdit" Visible="false" runat="server" /><asp:ImageButton id="buttonRun" Visible="false" runat="server" />
</form></body></html>
