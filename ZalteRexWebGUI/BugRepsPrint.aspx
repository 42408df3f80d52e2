<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.BugRepsPrint" AutoEventWireup="false" %>
<html><head><title>Bugs report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<div style="display:none"><asp:TextBox id="FromBox" runat="server" /><asp:TextBox id="ToBox" runat="server" />
<asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="FromBox" Enabled="false" runat="server" /><asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="ToBox" Enabled="false" runat="server" />
<asp:CompareValidator id="DateFromCompare" ControlToValidate="FromBox" Operator="DataTypeCheck" Type="Date" Enabled="false" runat="server" /><asp:CompareValidator id="DateToCompare" ControlToValidate="ToBox" Operator="DataTypeCheck" Type="Date" Enabled="false" runat="server" />
<asp:RangeValidator id="RangeValidator1" ControlToValidate="FromBox" Type="Date" MinimumValue="1/1/1900" MaximumValue="1/1/2100" Enabled="false" runat="server" /><asp:RangeValidator id="RangeValidator2" ControlToValidate="ToBox" Type="Date" MinimumValue="1/1/1900" MaximumValue="1/1/2100" Enabled="false" runat="server" />
<asp:Button id="Button1" Text="Show" runat="server" /><asp:HyperLink id="hlPrintReport" runat="server" /></div>
<table id="tblSummary" runat="server"><tr><td><asp:Label id="lblHeader" CssClass="rtitle" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgBugs" runat="server" /><asp:DataGrid id="dgMyBugs" runat="server" /></td></tr></table>
</form></body></html>
