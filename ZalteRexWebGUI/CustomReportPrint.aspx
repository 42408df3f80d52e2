<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomReportPrint" AutoEventWireup="false" %>
<html><head><title>Custom report</title><link rel="stylesheet" href="style.css"></head>
<body onload="window.print()"><form id="Form1" runat="server">
<h3><asp:Label id="lblReportName" runat="server" /></h3>
<asp:Table id="tblNoData" runat="server"><asp:TableRow id="TableRow1" runat="server"><asp:TableCell>The report has no rows.</asp:TableCell></asp:TableRow></asp:Table>
<asp:Literal id="litReport" runat="server" />
</form></body></html>
