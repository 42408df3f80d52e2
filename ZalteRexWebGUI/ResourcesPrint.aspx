<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ResourcesPrint" AutoEventWireup="false" %>
<html><head><title>Resources report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<table id="tblSummary" runat="server"><tr><td><asp:Label id="lblHeaderSum" CssClass="rtitle" runat="server" /><br>
<asp:Label id="lblFrom" Text="From" runat="server" /> <asp:Label id="lblDFrom" runat="server" /> <asp:Label id="lblTo" Text="to" runat="server" /> <asp:Label id="lblDTo" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgPersonSummary" runat="server" /><br><asp:DataGrid id="dgPersonTasks" runat="server" /></td></tr></table>
<table id="tblDetails" runat="server"><tr><td><asp:Label id="lblHeaderDet" CssClass="rtitle" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgPersonDetailed" runat="server" /></td></tr></table>
</form></body></html>
