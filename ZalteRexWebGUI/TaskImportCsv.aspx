<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.TaskImportCsv" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Import tasks</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" enctype="multipart/form-data" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Import tasks from a CSV file</h1>
<asp:Label id="ErrorFile" CssClass="err" runat="server" />
<table id="fileSelectTable" runat="server"><tr><td><asp:Label id="lSelFile" Text="File (columns separated by ;)" runat="server" /></td>
<td><input type="file" id="AttachedCSV" runat="server" /> <asp:CheckBox id="cbSkipFirstLine" Text="The first line holds the column names" runat="server" />
<sc:MyImageButton id="submitCSV" ImageUrl="images/up.gif" AlternateText="Read the file" runat="server" /></td></tr>
<tr><td colspan="2"><asp:Label id="lblDateTimeFormat" runat="server" /></td></tr></table>
<table id="userMappingTable" visible="false" runat="server"><tr><td><asp:Label id="lProj" Text="Into project" runat="server" /> <asp:DropDownList id="ddlProjects" runat="server" /></td></tr>
<tr><td><asp:DataGrid id="dgCollumns" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="Field" DataField="Value" />
<asp:TemplateColumn HeaderText="Column of the file"><ItemTemplate><asp:DropDownList id="ddlCollumn" DataSource='<%# csvCollumns %>' DataTextField="Value" DataValueField="Index" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid></td></tr>
<tr><td><sc:MyImageButton id="acceptCollumns" ImageUrl="images/back.png" AlternateText="Import" runat="server" /></td></tr></table>
</form>
</body></html>
