<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.ProjectDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="UploadControl" Src="UploadControl.ascx" %>
<%@ Register TagPrefix="uc" TagName="ProjectBilling" Src="ProjectBilling.ascx" %>
<%@ Register TagPrefix="uc" TagName="WflHistory" Src="WflHistory.ascx" %>
<%@ Register TagPrefix="uc" TagName="CustomFields" Src="customfieldsctrl.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<%@ Register TagPrefix="de" Namespace="DescriptionEditor" Assembly="DescriptionEditor" %>
<html><head><title>Project</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body id="bodyControl" runat="server">
<form id="mainForm" enctype="multipart/form-data" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Project</h1>
<table class="cardmenu"><tr>
<td><sc:MyImageButton id="SaveBtn1" ImageUrl="images/up.gif" AlternateText="Save" runat="server" /></td>
<td><sc:MyImageButton id="SaveNCloseBtn1" ImageUrl="images/back.png" AlternateText="Save and close" runat="server" /></td>
<td><sc:MyImageButton id="DeleteBtn1" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></td>
<td><sc:MyImageButton id="CancelBtn1" ImageUrl="images/down.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></td>
<td><sc:MyImageButton id="MembersListBtn" ImageUrl="images/users_a.gif" AlternateText="Members" CausesValidation="false" runat="server" /></td>
<td><sc:MyImageButton id="buttonManageNotifications" ImageUrl="images/options.gif" AlternateText="Notifications" CausesValidation="false" runat="server" /></td>
<td><asp:HyperLink id="hlPrev" Text="&lt; Previous" runat="server" /> <asp:HyperLink id="hlNext" Text="Next &gt;" runat="server" /></td>
</tr></table>
<asp:ValidationSummary id="vsSummary" runat="server" />
<asp:Label id="ErrorMessage" CssClass="err" runat="server" />
<table id="tblDisabledProject" visible="false" runat="server"><tr><td class="err">You have no right to see this project.</td></tr></table>
<table id="tblProjectDetails" width="100%" runat="server"><tr><td valign="top">
<table id="tblProjectDetailsLeft" class="card" runat="server">
<tr><td>Name</td><td><asp:TextBox id="ProjectName" MaxLength="50" Columns="40" runat="server" />
<asp:RequiredFieldValidator id="ProjectNameRequiredfieldvalidator" ControlToValidate="ProjectName" ErrorMessage="Enter a project name." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator>
<asp:CustomValidator id="cvProjName" ControlToValidate="ProjectName" ErrorMessage="The name holds characters that are not allowed." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
<tr><td>Customer</td><td><asp:DropDownList id="custList" runat="server" /></td></tr>
<tr><td>Status</td><td><asp:DropDownList id="ddlStatus" runat="server" /></td></tr>
<tr><td>Priority</td><td><asp:DropDownList id="Priority" runat="server" /></td></tr>
<tr><td>Due date</td><td><jsc:JSCalendarControl id="EstCompletionDate" runat="server" /></td></tr>
<tr><td>Duration (h)</td><td><asp:TextBox id="Duration" Columns="8" runat="server" />
<asp:RegularExpressionValidator id="regexpValidatorDuration" ControlToValidate="Duration" ValidationExpression="\d{0,7}([.,]\d{1,2})?" ErrorMessage="Enter the duration as a number." Display="Dynamic" runat="server">*</asp:RegularExpressionValidator></td></tr>
<tr><td>% done</td><td><asp:TextBox id="tbPercent" Columns="4" runat="server" />
<asp:RangeValidator id="rvPercentCmpl" ControlToValidate="tbPercent" Type="Integer" MinimumValue="0" MaximumValue="100" ErrorMessage="Percent done is 0 to 100." Display="Dynamic" runat="server">*</asp:RangeValidator></td></tr>
<tr><td>Description</td><td><de:Editor id="Description" runat="server" />
<asp:CustomValidator id="cvDescrTag" ErrorMessage="The description holds tags that are not allowed." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
<tr><td>Bug category</td><td><asp:DropDownList id="ddlBugCategory" runat="server" /></td></tr>
<tr><td>Request category</td><td><asp:DropDownList id="ddlReqCategory" runat="server" /></td></tr>
<tr><td>Bugs go to</td><td><asp:DropDownList id="ddlBugAssignee" runat="server" /> <asp:Label id="lblBlockedUsForBugs" Visible="false" Text="The chosen user can no longer take bugs." runat="server" /></td></tr>
<tr><td>Requests go to</td><td><asp:DropDownList id="ddlRequestAssignee" runat="server" /> <asp:Label id="lblBlockedUsForReqs" Visible="false" Text="The chosen user can no longer take requests." runat="server" /></td></tr>
</table>
<h3>Categories</h3>
<asp:DataGrid id="CategoriesGrid" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid" runat="server"><Columns>
<asp:TemplateColumn HeaderText="Name" SortExpression="Name"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Name") %></ItemTemplate><EditItemTemplate><asp:TextBox id="EditName" Text='<%# DataBinder.Eval(Container.DataItem, "Name") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Abbreviation" SortExpression="Abbreviation"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Abbreviation") %></ItemTemplate><EditItemTemplate><asp:TextBox id="EditAbbreviation" Columns="5" Text='<%# DataBinder.Eval(Container.DataItem, "Abbreviation") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Duration" SortExpression="EstDuration"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "EstDuration") %></ItemTemplate><EditItemTemplate><asp:TextBox id="EditDuration" Columns="5" Text='<%# DataBinder.Eval(Container.DataItem, "EstDuration") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:EditCommandColumn EditText="Edit" UpdateText="Save" CancelText="Cancel" />
<asp:TemplateColumn><ItemTemplate><asp:ImageButton id="CatDeleteButton" CommandName="Delete" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:Label id="CategoryErrorMessage" CssClass="err" runat="server" />
<table id="tblAddCategory" runat="server"><tr><td id="tdDefineHeader" runat="server">New category</td><td id="tdCategoryTooltip" runat="server"></td></tr>
<tr><td>Name <asp:TextBox id="CategoryName" runat="server" /><asp:CustomValidator id="NameCustomvalidator" ControlToValidate="CategoryName" ErrorMessage="A category of this name exists." Display="Dynamic" runat="server">*</asp:CustomValidator>
Abbreviation <asp:TextBox id="Abbrev" Columns="5" runat="server" /><asp:CustomValidator id="AbbrevCustomValidator" ControlToValidate="Abbrev" ErrorMessage="A category with this abbreviation exists." Display="Dynamic" runat="server">*</asp:CustomValidator>
Duration <asp:TextBox id="CatDuration" Columns="5" runat="server" /><asp:RangeValidator id="RangeValidator2" ControlToValidate="CatDuration" Type="Integer" MinimumValue="0" MaximumValue="100000" ErrorMessage="The duration must not be negative." Display="Dynamic" runat="server">*</asp:RangeValidator>
<sc:MyImageButton id="AddButton" ImageUrl="images/up.gif" AlternateText="Add category" runat="server" /></td></tr></table>
<uc:CustomFields id="custFields" runat="server" />
</td>
<td id="right" valign="top" runat="server"><asp:PlaceHolder id="plRightTable" runat="server">
<h3>Members</h3>
<asp:DataGrid id="dgProjectUsers" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="Member" DataField="DisplayName" />
<asp:BoundColumn HeaderText="Role" />
</Columns></asp:DataGrid>
<asp:PlaceHolder id="placeHolderPermissionsNote" runat="server"><p><span style="color:red">*</span> permissions differ from the role's.</p></asp:PlaceHolder>
<uc:UploadControl id="Uploader" runat="server" />
</asp:PlaceHolder></td></tr>
<tr><td id="tdBillSettings" colspan="2" runat="server"><uc:ProjectBilling id="projectBilling" runat="server" /></td></tr>
<tr><td colspan="2"><uc:WflHistory id="wHistory" runat="server" /></td></tr>
</table>
<table class="cardmenu"><tr>
<td><sc:MyImageButton id="SaveBtn2" ImageUrl="images/up.gif" AlternateText="Save" runat="server" /></td>
<td><sc:MyImageButton id="SaveNCloseBtn2" ImageUrl="images/back.png" AlternateText="Save and close" runat="server" /></td>
<td><sc:MyImageButton id="DeleteBtn2" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></td>
<td><sc:MyImageButton id="CancelBtn2" ImageUrl="images/down.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></td>
<td><asp:HyperLink id="hlPrev2" Text="&lt; Previous" runat="server" /> <asp:HyperLink id="hlNext2" Text="Next &gt;" runat="server" /></td>
</tr></table>
</form>
</body></html>
