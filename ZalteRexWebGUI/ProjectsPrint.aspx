<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectsPrint" AutoEventWireup="false" %>
<html><head><title>Project report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<div style="display:none"><asp:RadioButtonList id="ReportType" runat="server" /><asp:TextBox id="FromBox" runat="server" /><asp:TextBox id="ToBox" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="FromBox" Enabled="false" runat="server" /><asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="ToBox" Enabled="false" runat="server" />
<asp:CompareValidator id="DateFromCompare" ControlToValidate="FromBox" Operator="DataTypeCheck" Type="Date" Enabled="false" runat="server" /><asp:CompareValidator id="DateToCompare" ControlToValidate="ToBox" Operator="DataTypeCheck" Type="Date" Enabled="false" runat="server" />
<asp:RangeValidator id="RangeValidator1" ControlToValidate="FromBox" Type="Date" MinimumValue="1/1/1900" MaximumValue="1/1/2100" Enabled="false" runat="server" /><asp:RangeValidator id="RangeValidator2" ControlToValidate="ToBox" Type="Date" MinimumValue="1/1/1900" MaximumValue="1/1/2100" Enabled="false" runat="server" />
<asp:Button id="Button1" Text="Show" runat="server" /></div>
<h3>Project report</h3>
<table id="tblSummary" runat="server"><tr><td><asp:Label id="lblHeaderSum" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblDetails" runat="server"><tr><td><asp:Label id="lblHeaderDet" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblTaskList" runat="server"><tr><td><asp:Label id="lblHeaderTask" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblTaskDue" runat="server"><tr><td><asp:Label id="lblHeaderDue" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblDelayed" runat="server"><tr><td><asp:Label id="lblHeaderDel" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblPMSummary" runat="server"><tr><td><asp:Label id="lblPMProjects" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblEstimated" runat="server"><tr><td><asp:Label id="lblEstimated" CssClass="rtitle" runat="server" /></td></tr></table>
<table id="tblTasksFor" runat="server"><tr><td><asp:Label id="lblTasksFor" CssClass="rtitle" runat="server" /></td></tr></table>
<asp:DataGrid id="dgGrid1" runat="server" /><br><asp:DataGrid id="dgGrid2" runat="server" />
</form></body></html>
