<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomReportRun" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Custom report</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body><form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3><asp:Label id="labelReportName" runat="server" /></h3>
<p><sc:MyImageButton id="buttonRun" ImageUrl="images/search.gif" AlternateText="Run" runat="server" /> <sc:MyImageButton id="buttonEdit" ImageUrl="images/report_generator_r.gif" AlternateText="Edit" CausesValidation="false" runat="server" />
 <asp:Image id="PrinterIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlPrintReport" Text="Print" NavigateUrl="CustomReportPrint.aspx" Target="_blank" runat="server" />
 <asp:Image id="ExportIcon" ImageUrl="images/reports.gif" runat="server" /> <asp:HyperLink id="hlExport" Text="Export" NavigateUrl="CustomReportRun.aspx?export=html" runat="server" /></p>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<div style="display:none"><asp:TextBox id="fakeTextBox" Text="x" runat="server" /><asp:RequiredFieldValidator id="rfvFake" ControlToValidate="fakeTextBox" Enabled="false" runat="server" /></div>
<asp:DataGrid id="gridFilters" AutoGenerateColumns="false" Visible="false" CssClass="list" runat="server"><HeaderStyle CssClass="header" /><Columns>
<asp:TemplateColumn HeaderText="Filter"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "DisplayName") %><asp:Label id="labelFieldName" Visible="false" Text='<%# DataBinder.Eval(Container.DataItem, "FieldName") %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Value"><ItemTemplate>contains <asp:TextBox id="textBoxString" runat="server" /><asp:CustomValidator id="validateSpecialChars" ControlToValidate="textBoxString" ErrorMessage="The characters % and * are not allowed." Display="Dynamic" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox id="textBoxDecimal" Columns="8" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:TextBox id="textBoxInteger" Columns="8" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><jsc:JSCalendarControl id="jsdpDate" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate>from <asp:TextBox id="textBoxIntFrom" Columns="8" runat="server" /> to <asp:TextBox id="textBoxIntTo" Columns="8" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate>from <asp:TextBox id="textBoxDecimalFrom" Columns="8" runat="server" /> to <asp:TextBox id="textBoxDecimalTo" Columns="8" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:RadioButton id="rbAutomatic" GroupName="range" Text="Period" Checked="true" runat="server" />
 <asp:DropDownList id="listAutoRangeType" runat="server"><asp:ListItem Value="">(any)</asp:ListItem><asp:ListItem Value="today">Today</asp:ListItem><asp:ListItem Value="yesterday">Yesterday</asp:ListItem><asp:ListItem Value="currentweek">This week</asp:ListItem><asp:ListItem Value="previousweek">Last week</asp:ListItem><asp:ListItem Value="currentmonth">This month</asp:ListItem><asp:ListItem Value="previousmonth">Last month</asp:ListItem><asp:ListItem Value="currentyear">This year</asp:ListItem><asp:ListItem Value="previousyear">Last year</asp:ListItem></asp:DropDownList><br>
 <asp:RadioButton id="rbManual" GroupName="range" Text="Dates" runat="server" /> <jsc:JSCalendarControl id="jsdpDateFrom" runat="server" /> - <jsc:JSCalendarControl id="jsdpDateTo" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:RadioButtonList id="rbBoolean" RepeatDirection="Horizontal" runat="server"><asp:ListItem Value="" Selected="True">Any</asp:ListItem><asp:ListItem Value="True">Yes</asp:ListItem><asp:ListItem Value="False">No</asp:ListItem></asp:RadioButtonList></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<span id="spanNoRun" runat="server">Set the filters and press Run.</span>
<table id="tableNoData" runat="server"><tr><td>The report has no rows.</td></tr></table>
<table id="nodataTable" visible="false" runat="server"><tr><td></td></tr></table>
<asp:Literal id="literalReport" runat="server" />
</form></body></html>
