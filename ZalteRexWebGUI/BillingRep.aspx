<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.BillingRep" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Billing report</title><link rel="stylesheet" href="style.css">
<script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body>
<form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Billing report</h3>
<asp:ValidationSummary id="vsSumm" runat="server" />
<table class="filter"><tr>
<td><asp:RadioButton id="radioButtonReportTypeAllBilling" GroupName="rtype" Text="Summary" Checked="true" runat="server" /> <asp:RadioButton id="radioButtonReportTypeTime" GroupName="rtype" Text="Detailed" runat="server" /></td>
<td><table id="assigneeTable" runat="server"><tr><td>Project <asp:DropDownList id="listProject" AutoPostBack="true" runat="server" /> <asp:Label id="lblPrevPrj" runat="server" />
 <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="listProject" ErrorMessage="Select a project." Display="None" runat="server" /></td></tr></table></td>
<td>From <jsc:JSCalendarControl id="fromDate" runat="server" /></td><td>To <jsc:JSCalendarControl id="toDate" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Label id="lblSelectCust" Text="Customer" runat="server" /> <asp:RadioButtonList id="rblCustomers" RepeatDirection="Horizontal" RepeatLayout="Flow" runat="server" /></td>
<td colspan="2"><asp:CheckBox id="bUseTaxe" Text="Add tax" runat="server" /> <asp:Label id="Label1" Text="Tax rate, %" runat="server" /> <asp:TextBox id="TaxRate" Columns="5" runat="server" />
 <asp:RangeValidator id="TaxRateValidator" ControlToValidate="TaxRate" Type="Double" MinimumValue="0" MaximumValue="100" ErrorMessage="Tax rate must be 0 to 100." Display="None" runat="server" />
 <asp:CompareValidator id="cvTaxRate" ControlToValidate="TaxRate" Operator="DataTypeCheck" Type="Double" ErrorMessage="Tax rate must be a number." Display="None" runat="server" /></td>
<td><sc:MyImageButton id="buttonRefresh" ImageUrl="images/search.gif" AlternateText="Show report" runat="server" /></td></tr></table>
<p class="links"><asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" runat="server" /></p>
<p><asp:Label id="labelReportTypeTitle" CssClass="rtitle" runat="server" /> <asp:Label id="labelFor" runat="server" /></p>
<asp:DataGrid id="gridBilling" Visible="false" runat="server" />
<span id="spanData" runat="server"></span>
<table id="tableNoData" runat="server"><tr><td>No data for this report.</td></tr></table>
</form></body></html>
