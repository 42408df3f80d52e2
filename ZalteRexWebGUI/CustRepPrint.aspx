<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustRepPrint" AutoEventWireup="false" %>
<html><head><title>Customer report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<table id="tblSummary" runat="server"><tr><td><asp:Label id="lblHeaderSum" CssClass="rtitle" runat="server" /> <asp:Label id="lblDFrom" runat="server" /> - <asp:Label id="lblDTo" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgConsSum" runat="server" /><br><asp:DataGrid id="dgTaskTypes" runat="server" /></td></tr></table>
<table id="tblDetails" runat="server"><tr><td><asp:Label id="lblHeaderDet" CssClass="rtitle" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgCustDet" runat="server" /></td></tr></table>
</form></body></html>
