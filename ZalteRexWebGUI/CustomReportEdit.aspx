<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.CustomReportEdit" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<html><head><title>Custom report</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="reports.js"></script></head>
<body id="pageBody" runat="server"><form id="Form1" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h3>Custom report</h3>
<p class="buttons"><sc:MyImageButton id="buttonApply_1" ImageUrl="images/empty.gif" AlternateText="Save" runat="server" />
<sc:MyImageButton id="buttonSaveAndClose_1" ImageUrl="images/empty.gif" AlternateText="Save and close" runat="server" />
<sc:MyImageButton id="buttonSaveAndRun_1" ImageUrl="images/empty.gif" AlternateText="Save and run" runat="server" />
<sc:MyImageButton id="buttonDelete_1" ImageUrl="images/empty.gif" AlternateText="Delete" CausesValidation="false" runat="server" />
<sc:MyImageButton id="buttonCancel_1" ImageUrl="images/empty.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></p>
<asp:ValidationSummary id="ValidationSummary" runat="server" />
<table class="form">
<tr><td>Title</td><td><asp:TextBox id="textBoxReportTitle" Columns="50" runat="server" />
 <asp:RequiredFieldValidator id="rfvTitle" ControlToValidate="textBoxReportTitle" ErrorMessage="Enter a title." Display="None" runat="server" /></td></tr>
<tr id="trSelection" runat="server"><td>Data source</td><td><asp:ListBox id="listBoxDataSource" Rows="5" runat="server" />
 <sc:MyImageButton id="buttonSelectDataSource" ImageUrl="images/empty.gif" AlternateText="Select" CausesValidation="false" runat="server" /></td></tr>
<tr id="trGridFields" runat="server"><td colspan="2">
<asp:DataGrid id="gridFields" AutoGenerateColumns="false" CssClass="list" runat="server"><HeaderStyle CssClass="header" /><Columns>
<asp:TemplateColumn HeaderText="Show"><ItemTemplate><asp:CheckBox id="checkBoxFieldIncluded" Checked='<%# DataBinder.Eval(Container.DataItem, "TemplateFieldID").ToString() != "0" || DataBinder.Eval(Container.DataItem, "TemplateID").ToString() == "0" %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:BoundColumn DataField="DisplayName" HeaderText="Field" />
<asp:TemplateColumn HeaderText="Width"><ItemTemplate><asp:TextBox id="textBoxWidth" Columns="3" Text='<%# DataBinder.Eval(Container.DataItem, "Width") %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Font"><ItemTemplate><asp:DropDownList id="listFontName" runat="server"><asp:ListItem Value="">(default)</asp:ListItem><asp:ListItem>Arial</asp:ListItem><asp:ListItem>Verdana</asp:ListItem><asp:ListItem>Tahoma</asp:ListItem><asp:ListItem>Times New Roman</asp:ListItem><asp:ListItem>Courier New</asp:ListItem></asp:DropDownList>
 <asp:DropDownList id="listFontSize" runat="server"><asp:ListItem Value="0">(default)</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>16</asp:ListItem></asp:DropDownList></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="B / I / U"><ItemTemplate><asp:CheckBox id="checkBoxFontBold" Checked='<%# DataBinder.Eval(Container.DataItem, "FontBold") %>' runat="server" /><asp:CheckBox id="checkBoxFontItalic" Checked='<%# DataBinder.Eval(Container.DataItem, "FontItalic") %>' runat="server" /><asp:CheckBox id="checkBoxFontUnderline" Checked='<%# DataBinder.Eval(Container.DataItem, "FontUnderline") %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Align / sort / default filter"><ItemTemplate><asp:DropDownList id="listAlign" SelectedValue='<%# ((int)DataBinder.Eval(Container.DataItem, "Align")) == 0 ? "1" : ((int)DataBinder.Eval(Container.DataItem, "Align")).ToString() %>' runat="server" />
 <asp:DropDownList id="listSortOrder" runat="server" /> <asp:DropDownList id="listDefFilterType" runat="server" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid></td></tr>
</table>
<p class="buttons"><sc:MyImageButton id="buttonApply_2" ImageUrl="images/empty.gif" AlternateText="Save" runat="server" />
<sc:MyImageButton id="buttonSaveAndClose_2" ImageUrl="images/empty.gif" AlternateText="Save and close" runat="server" />
<sc:MyImageButton id="buttonSaveAndRun_2" ImageUrl="images/empty.gif" AlternateText="Save and run" runat="server" />
<sc:MyImageButton id="buttonDelete_2" ImageUrl="images/empty.gif" AlternateText="Delete" CausesValidation="false" runat="server" />
<sc:MyImageButton id="buttonCancel_2" ImageUrl="images/empty.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></p>
</form></body></html>
