<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.Administration" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="RichGridPagers" Src="RichGridPagers.ascx" %>
<html><head><title>Default lists</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>Default lists</h2>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<table id="MyTable" class="lists" width="100%" runat="server">
<tr><td valign="top" width="50%">
<h3><asp:Label id="lblStatusList" Text="Statuses" runat="server" /></h3>
<asp:DataGrid id="dgStatus" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="50" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn HeaderText="Status" SortExpression="StatusName">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "StatusName") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbStatusName" Columns="20" Text='<%# DataBinder.Eval(Container.DataItem, "StatusName") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdStatusName" ControlToValidate="tbStatusName" ErrorMessage="Enter the status name." Display="Dynamic" runat="server" /><asp:CustomValidator id="cvEdDuplicateStatusName" ErrorMessage="This status already exists." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:BoundColumn HeaderText="Type" DataField="StatusType" SortExpression="StatusType" ReadOnly="true" />
<asp:TemplateColumn HeaderText="Treat as completed" SortExpression="TreatAsCompleted">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "TreatAsCompleted") %></ItemTemplate>
<EditItemTemplate><asp:DropDownList id="ddlTreatAs" SelectedValue='<%# DataBinder.Eval(Container.DataItem, "TreatAsCompleted") %>' runat="server"><asp:ListItem Value="False">False</asp:ListItem><asp:ListItem Value="True">True</asp:ListItem></asp:DropDownList></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="">
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/btn_delete.svg" AlternateText="Delete" ToolTip="Delete" CausesValidation="false" runat="server" /> </ItemTemplate>
<EditItemTemplate> <asp:ImageButton id="btnUpdate" CommandName="Update" ImageUrl="images/btn_update.svg" AlternateText="Save" ToolTip="Save" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnCancel" CommandName="Cancel" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> </EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichGridPagersStatus" runat="server" />
<p>Name <asp:TextBox id="tbName" Columns="15" runat="server" />
 Type <asp:DropDownList id="ddlType" runat="server"><asp:ListItem Value="Task">Task</asp:ListItem><asp:ListItem Value="Bug">Bug</asp:ListItem><asp:ListItem Value="Request">Request</asp:ListItem><asp:ListItem Value="Project">Project</asp:ListItem></asp:DropDownList>
 Completed <asp:DropDownList id="ddlTreatAsCompleted" runat="server"><asp:ListItem Value="False">False</asp:ListItem><asp:ListItem Value="True">True</asp:ListItem></asp:DropDownList>
 <asp:ImageButton id="btnStatAdd" ImageUrl="images/btn_add.svg" AlternateText="Add status" ToolTip="Add status" CausesValidation="false" runat="server" />
 <asp:CustomValidator id="cvStatusNameRequired" ErrorMessage="Enter the status name and type." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDuplicateStatusName" ErrorMessage="This status already exists." Display="Dynamic" runat="server" /></p>
</td><td valign="top">
<h3><asp:Label id="lblCategories" Text="Categories" runat="server" /></h3>
<asp:DataGrid id="dgCategories" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="50" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn HeaderText="Category" SortExpression="Name">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Name") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbCategoryName" Columns="20" Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdCategoryName" ControlToValidate="tbCategoryName" ErrorMessage="Enter the category name." Display="Dynamic" runat="server" /><asp:CustomValidator id="cvEdDuplicateCategories" ErrorMessage="This category or abbreviation already exists." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Abbreviation" SortExpression="Abbreviation">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Abbreviation") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbAbb" Columns="6" Text='<%# DataBinder.Eval(Container.DataItem, "Abbreviation") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdCategoryAbbreviation" ControlToValidate="tbAbb" ErrorMessage="Enter the abbreviation." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Duration (days)" SortExpression="EstDuration">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "EstDuration") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbDuration" Columns="6" Text='<%# DataBinder.Eval(Container.DataItem, "EstDuration") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdCategoryDuration" ControlToValidate="tbDuration" ErrorMessage="Enter the duration." Display="Dynamic" runat="server" /><asp:CompareValidator id="cvEdCategoryDurationPositive" ControlToValidate="tbDuration" Operator="GreaterThanEqual" ValueToCompare="0" Type="Integer" ErrorMessage="The duration must not be negative." Display="Dynamic" runat="server" /><asp:CompareValidator id="cvEdCategoryDurationNumeric" ControlToValidate="tbDuration" Operator="DataTypeCheck" Type="Integer" ErrorMessage="The duration must be a whole number." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="">
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/btn_delete.svg" AlternateText="Delete" ToolTip="Delete" CausesValidation="false" runat="server" /> </ItemTemplate>
<EditItemTemplate> <asp:ImageButton id="btnUpdate" CommandName="Update" ImageUrl="images/btn_update.svg" AlternateText="Save" ToolTip="Save" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnCancel" CommandName="Cancel" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> </EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichgridpagersCategories" runat="server" />
<p>Name <asp:TextBox id="tbCatName" Columns="15" runat="server" /> Abbreviation <asp:TextBox id="tbAbbrev" Columns="5" runat="server" />
 Duration <asp:TextBox id="tbDur" Columns="4" runat="server" />
 <asp:ImageButton id="btnCAdd" ImageUrl="images/btn_add.svg" AlternateText="Add category" ToolTip="Add category" CausesValidation="false" runat="server" />
 <asp:ImageButton id="btnCatAdd" Visible="false" ImageUrl="images/empty.gif" runat="server" />
 <asp:CustomValidator id="cvCategoryNameRequired" ErrorMessage="Enter the category name and abbreviation." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDurationRequired" ErrorMessage="Enter the duration." Display="Dynamic" runat="server" />
 <asp:CompareValidator id="cvDurationValid" ControlToValidate="tbDur" Operator="DataTypeCheck" Type="Integer" ErrorMessage="The duration must be a whole number." Display="Dynamic" runat="server" />
 <asp:CompareValidator id="cvPositiveDuration" ControlToValidate="tbDur" Operator="GreaterThanEqual" ValueToCompare="0" Type="Integer" ErrorMessage="The duration must not be negative." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDuplicateCategories" ErrorMessage="This category or abbreviation already exists." Display="Dynamic" runat="server" /></p>
</td></tr>
<tr><td valign="top">
<h3><asp:Label id="lblBugTypes" Text="Bug types" runat="server" /></h3>
<asp:DataGrid id="dgBugTypes" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="50" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn HeaderText="Bug type" SortExpression="Name">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Name") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbBugTypeName" Columns="20" Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdBugTypeName" ControlToValidate="tbBugTypeName" ErrorMessage="Enter the bug type." Display="Dynamic" runat="server" /><asp:CustomValidator id="cvEdDuplicateBugTypes" ErrorMessage="This bug type already exists." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="">
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/btn_delete.svg" AlternateText="Delete" ToolTip="Delete" CausesValidation="false" runat="server" /> </ItemTemplate>
<EditItemTemplate> <asp:ImageButton id="btnUpdate" CommandName="Update" ImageUrl="images/btn_update.svg" AlternateText="Save" ToolTip="Save" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnCancel" CommandName="Cancel" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> </EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichgridpagersBugTypes" runat="server" />
<p>Name <asp:TextBox id="tbBTName" Columns="15" runat="server" />
 <asp:ImageButton id="btnBTAdd" ImageUrl="images/btn_add.svg" AlternateText="Add bug type" ToolTip="Add bug type" CausesValidation="false" runat="server" />
 <asp:CustomValidator id="cvBugTypeNameRequired" ErrorMessage="Enter the bug type." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDuplicateBugTypes" ErrorMessage="This bug type already exists." Display="Dynamic" runat="server" /></p>
</td><td valign="top">
<h3><asp:Label id="lblPriorities" Text="Priorities" runat="server" /></h3>
<asp:DataGrid id="dgPriorities" AutoGenerateColumns="false" AllowSorting="true" AllowPaging="true" PageSize="50" CssClass="grid" Width="100%" runat="server">
<HeaderStyle CssClass="gridhead" /><PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn HeaderText="Priority" SortExpression="Name">
<ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Name") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tbDGPriority" Columns="20" Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' runat="server" /><asp:RequiredFieldValidator id="rfvEdPriorityName" ControlToValidate="tbDGPriority" ErrorMessage="Enter the priority." Display="Dynamic" runat="server" /><asp:CustomValidator id="cvEdDuplicatePriorities" ErrorMessage="This priority already exists." Display="Dynamic" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="">
<ItemTemplate> <asp:ImageButton id="btnEdit" CommandName="Edit" ImageUrl="images/btn_edit.svg" AlternateText="Edit" ToolTip="Edit" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/btn_delete.svg" AlternateText="Delete" ToolTip="Delete" CausesValidation="false" runat="server" /> </ItemTemplate>
<EditItemTemplate> <asp:ImageButton id="btnUpdate" CommandName="Update" ImageUrl="images/btn_update.svg" AlternateText="Save" ToolTip="Save" CausesValidation="false" runat="server" /> <asp:ImageButton id="btnCancel" CommandName="Cancel" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> </EditItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<uc:RichGridPagers id="RichgridpagersPriorities" runat="server" />
<p>Name <asp:TextBox id="tbPriorityName" Columns="15" runat="server" />
 <asp:ImageButton id="btnPRAdd" ImageUrl="images/btn_add.svg" AlternateText="Add priority" ToolTip="Add priority" CausesValidation="false" runat="server" />
 <asp:CustomValidator id="cvPriorityNameRequired" ErrorMessage="Enter the priority." Display="Dynamic" runat="server" />
 <asp:CustomValidator id="cvDuplicatePriorities" ErrorMessage="This priority already exists." Display="Dynamic" runat="server" /></p>
</td></tr></table>
</form></body></html>
