<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.CustomFieldsCtrl" AutoEventWireup="false" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<asp:ValidationSummary id="ValidationSummary1" runat="server" />
<asp:DataGrid id="dgFields" AutoGenerateColumns="false" ShowHeader="false" CssClass="fields" runat="server"><Columns>
<asp:TemplateColumn><ItemTemplate><asp:Label id="DisplayNameField" Text='<%# DataBinder.Eval(Container.DataItem, "DisplayName") %>' runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate>
<asp:TextBox id="textBoxString" Visible="false" runat="server" />
<asp:TextBox id="textBoxDecimal" Visible="false" runat="server" />
<asp:RangeValidator id="rvalDecimal" ControlToValidate="textBoxDecimal" Type="Double" MinimumValue="-1E15" MaximumValue="1E15" ErrorMessage="Enter a number." Enabled="false" Visible="false" Display="Dynamic" runat="server">*</asp:RangeValidator>
<jsc:JSCalendarControl id="jsdpDate" Visible="false" runat="server" />
<asp:CheckBox id="chbBoolean" Visible="false" Text='<%# DataBinder.Eval(Container.DataItem, "DisplayName") %>' runat="server" />
</ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
