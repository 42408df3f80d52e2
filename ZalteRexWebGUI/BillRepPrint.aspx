<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.BillRepPrint" AutoEventWireup="false" %>
<html><head><title>Billing report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<table id="tblSummary" runat="server"><tr><td><asp:Label id="lblNoData" Text="No data for this report." Visible="false" runat="server" /><span id="spanData" runat="server"></span></td></tr></table>
</form></body></html>
