<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.Reports" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Summary report</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Summary report</h3>
<table class="filter"><tr><td>Month <asp:DropDownList id="Month" AutoPostBack="true" runat="server" /></td><td>Year <asp:DropDownList id="ddlYear" AutoPostBack="true" runat="server" /></td></tr></table>
<p class="links"><asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
<table id="noDataTable" runat="server"><tr><td>No time was logged in this month.</td></tr></table>
<p><asp:Label id="labelPersonGridTitle" CssClass="rtitle" Text="By person" runat="server" /></p><asp:DataGrid id="summaryPersonGrid" runat="server" />
<p><asp:Label id="labelProjectGridTitle" CssClass="rtitle" Text="By project" runat="server" /></p><asp:DataGrid id="summaryProjectGrid" runat="server" />
<p><asp:Label id="labelCategoryGridTitle" CssClass="rtitle" Text="By category" runat="server" /></p><asp:DataGrid id="summaryCategoryGrid" runat="server" />
<p><asp:Label id="labelCustomerGridTitle" CssClass="rtitle" Text="By customer" runat="server" /></p><asp:DataGrid id="summaryCustomerGrid" runat="server" />
</form></body></html>
