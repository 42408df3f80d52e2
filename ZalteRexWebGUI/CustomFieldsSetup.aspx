<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomFieldsSetup" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<html><head><title>Custom fields</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Custom fields</h2>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<table id="MyTable" width="60%" runat="server">
<tr><td>Fields of <asp:DropDownList id="ddlEntity" AutoPostBack="true" runat="server" /></td></tr>
<tr><td>
<asp:DataGrid id="dgFields" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="15" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn HeaderText="Name" SortExpression="DisplayName">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "DisplayName") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbEdName" Text='<%# DataBinder.Eval(Container.DataItem, "DisplayName") %>' runat="server" />
<asp:RequiredFieldValidator id="rfvEdName" ControlToValidate="tbEdName" ErrorMessage="Enter the field name." Display="Dynamic" runat="server" />
<asp:CustomValidator id="cvEdDuplicateFieldName" ErrorMessage="A field with this name already exists." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Type" SortExpression="DataType">
<ItemTemplate><%# (Solvetix.Core.Metadata.DataTypeEnum)Convert.ToInt32(DataBinder.Eval(Container.DataItem, "DataType")) %></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn>
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/btn_delete.svg" AlternateText="Delete" ToolTip="Delete" CausesValidation="false" runat="server" /> </ItemTemplate>
<EditItemTemplate> <asp:ImageButton id="btnUpdate" CommandName="Update" ImageUrl="images/btn_update.svg" AlternateText="Save" ToolTip="Save" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnCancel" CommandName="Cancel" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> </EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichGridPagersFields" runat="server" />
</td></tr>
<tr><td>New field <asp:TextBox id="tbName" runat="server" /> of type <asp:DropDownList id="ddlType" runat="server" />
 <asp:ImageButton id="btnFieldAdd" ImageUrl="images/btn_add.svg" AlternateText="Add field" ToolTip="Add field" CausesValidation="false" runat="server" />
 <asp:CustomValidator id="cvFieldNameRequired" ErrorMessage="Enter the field name." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDuplicateFieldName" ErrorMessage="A field with this name already exists." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvOperationError" ErrorMessage="The field could not be changed." Display="Dynamic" runat="server" /></td></tr>
</table>
</form></body></html>
