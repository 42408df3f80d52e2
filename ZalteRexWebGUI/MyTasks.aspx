<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.MyTasks" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<html><head><title>Dashboard</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Dashboard</h1>
<p><asp:CheckBox id="chbAssignedTasks" Text="Only items assigned to me" AutoPostBack="true" runat="server" /></p>
<h3>Tasks due this week</h3>
<asp:DataGrid id="DataGrid1" AutoGenerateColumns="false" CssClass="grid" runat="server" />
<h3>Late tasks</h3>
<asp:DataGrid id="Datagrid2" AutoGenerateColumns="false" CssClass="grid" runat="server" />
<h3>Tasks over budget</h3>
<asp:DataGrid id="Datagrid3" AutoGenerateColumns="false" CssClass="grid" runat="server" />
<h3>Open bugs</h3>
<asp:DataGrid id="Datagrid4" AutoGenerateColumns="false" CssClass="grid" runat="server" />
<h3>Open requests</h3>
<asp:DataGrid id="DataGrid5" AutoGenerateColumns="false" CssClass="grid" runat="server" />
<h3>Messages of the last 7 days</h3>
<asp:DataGrid id="DataGrid6" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="Date" DataField="PostDate" />
<asp:BoundColumn HeaderText="From" DataField="PostedByName" />
<asp:BoundColumn HeaderText="Message" DataField="MessageTextHTML" />
</Columns></asp:DataGrid>
<table id="nodataTable" class="nodata" runat="server"><tr><td>No messages.</td></tr></table>
</form>
</body></html>
