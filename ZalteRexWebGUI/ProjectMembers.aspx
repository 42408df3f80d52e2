<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectMembers" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Project members</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Members of <asp:Label id="ProjName" Visible="false" runat="server" /></h1>
<p><sc:MyImageButton id="btnSave" ImageUrl="images/back.png" AlternateText="Save" runat="server" />
<sc:MyImageButton id="btnCancel" ImageUrl="images/down.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></p>
<asp:Label id="lblErr" CssClass="err" runat="server" />
<asp:DataGrid id="dgProjectUsers" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid" runat="server"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="cbCheckUser" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn HeaderText="User" DataField="DisplayName" SortExpression="DisplayName" />
<asp:TemplateColumn HeaderText="Role"><ItemTemplate><asp:DropDownList id="ddlUserRole" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:HyperLink id="hlProjPermissions" Text="Permissions" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</form>
</body></html>
