<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ReportsPrint" AutoEventWireup="false" %>
<html><head><title>Summary report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<p><asp:Label id="lblHeader" CssClass="rtitle" runat="server" /></p>
<p class="rtitle">By person</p><asp:DataGrid id="summaryPersonGrid" runat="server" />
<p class="rtitle">By project</p><asp:DataGrid id="summaryProjectGrid" runat="server" />
<p class="rtitle">By category</p><asp:DataGrid id="summaryCategoryGrid" runat="server" />
<p class="rtitle">By customer</p><asp:DataGrid id="summaryCustomerGrid" runat="server" />
</form></body></html>
