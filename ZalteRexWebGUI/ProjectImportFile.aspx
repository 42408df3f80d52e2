<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectImportFile" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Import project</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" enctype="multipart/form-data" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Import a project file (XML)</h1>
<asp:Label id="ErrorFile" CssClass="err" runat="server" />
<p><asp:Label id="lSelFile" Text="Project XML file" runat="server" /> <input type="file" id="AttachedXML" runat="server" />
<sc:MyImageButton id="submitXML" ImageUrl="images/up.gif" AlternateText="Read the file" runat="server" /></p>
<table class="card">
<tr><td><asp:Label id="lProjName" Text="Project name" Visible="false" runat="server" /></td><td><asp:TextBox id="tbProjName" Columns="50" Visible="false" runat="server" /> <asp:Label id="ErrorMessageProjName" CssClass="err" Visible="false" runat="server" /></td></tr>
<tr><td><asp:Label id="lProjDesc" Text="Description" Visible="false" runat="server" /></td><td><asp:TextBox id="tbProjDesc" TextMode="MultiLine" Rows="4" Columns="50" Visible="false" runat="server" /> <asp:Label id="ErrorMessageProjDesc" CssClass="err" Visible="false" runat="server" /></td></tr>
</table>
<table id="userMappingTable" visible="false" runat="server"><tr><td>
<asp:DataGrid id="dgProjectUsers" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="User in the file" DataField="MsUserName" />
<asp:BoundColumn HeaderText="No." DataField="Uid" />
<asp:TemplateColumn HeaderText="User"><ItemTemplate><asp:DropDownList id="ddlEPUser" DataSource='<%# DataBinder.Eval(Container.DataItem, "List") %>' DataTextField="DisplayName" DataValueField="UserID" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Role"><ItemTemplate><asp:DropDownList id="ddlUserRole" DataSource='<%# ZalteRex.BusinessLogic.Operations.RoleService.RequestList() %>' DataTextField="Name" DataValueField="RoleID" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid></td></tr></table>
<p><sc:MyImageButton id="acceptUsers" ImageUrl="images/back.png" AlternateText="Import" Visible="false" runat="server" /></p>
</form>
</body></html>
