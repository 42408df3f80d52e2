<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ReqRepsPrint" AutoEventWireup="false" %>
<html><head><title>Requests report</title><link rel="stylesheet" href="style.css"></head>
<body onload="if(location.search.indexOf('export=')<0)window.print()">
<form id="Form1" runat="server">
<p><asp:Label id="lblHeader" CssClass="rtitle" runat="server" /></p>
<asp:DataGrid id="gridReqs" runat="server" />
</form></body></html>
