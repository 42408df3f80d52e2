<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectMessages" AutoEventWireup="false" %>
<html><head><title>Project messages</title><link rel="stylesheet" href="style.css"></head>
<body>
<form id="mainForm" runat="server">
<h2>Messages of <asp:Label id="lblProj" runat="server" /></h2>
<asp:Label id="lblError" CssClass="err" runat="server" />
<table id="tblAttachments" runat="server"><tr><td>
<asp:DataGrid id="dgMessages" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="Date" DataField="PostDate" />
<asp:BoundColumn HeaderText="From" DataField="PostedByName" />
<asp:BoundColumn HeaderText="Message" DataField="MessageTextHTML" />
</Columns></asp:DataGrid></td></tr></table>
<p><a href="javascript:window.close()">Close</a></p>
</form>
</body></html>
