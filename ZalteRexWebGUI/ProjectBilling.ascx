<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.ProjectBilling" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<%@ Register TagPrefix="jsc" Namespace="JSCalendar" Assembly="JSCalendar" %>
<h3>Billing</h3>
<table class="billing">
<tr><td><asp:RadioButton id="rbtnBillTaskRate" GroupName="bill" Text="Task rates" runat="server" /></td></tr>
<tr><td><asp:RadioButton id="rbtnBillResHourly" GroupName="bill" Text="Resource hourly rates" runat="server" /></td></tr>
<tr><td><asp:RadioButton id="rbtnBillCustHourly" GroupName="bill" Text="Customer hourly rate" runat="server" /></td></tr>
<tr><td><asp:RadioButton id="rbtnBillProjHourly" GroupName="bill" Text="Project hourly rate" runat="server" />
<span id="spanHourly" runat="server"><asp:TextBox id="billProjHourlyRate" Columns="8" runat="server" /></span>
<asp:CustomValidator id="customvalidator_HourlyRate" ControlToValidate="billProjHourlyRate" OnServerValidate="Currency_Validate" ErrorMessage="Enter a valid hourly rate." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
<tr><td><asp:RadioButton id="rbtnBillProjFixed" GroupName="bill" Text="Fixed project cost" runat="server" />
<span id="spanFixed" runat="server"><asp:TextBox id="billProjFixedCost" Columns="8" runat="server" /></span>
<asp:CustomValidator id="customValidator_FixedRate" ControlToValidate="billProjFixedCost" OnServerValidate="Currency_Validate" ErrorMessage="Enter a valid fixed cost." Display="Dynamic" runat="server">*</asp:CustomValidator></td></tr>
</table>
<h4>Expenses</h4>
<asp:Label id="lblNoExp" Text="No expenses." runat="server" />
<asp:DataGrid id="dgExps" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid" runat="server"><Columns>
<asp:TemplateColumn HeaderText="Date" SortExpression="1"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "ExpenseDate", "{0:d}") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtDate" Columns="10" Text='<%# DataBinder.Eval(Container.DataItem, "ExpenseDate", "{0:d}") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Description" SortExpression="2"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Description") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtDescr" Text='<%# DataBinder.Eval(Container.DataItem, "Description") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Amount" SortExpression="3"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Amount") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtAmount" Columns="8" Text='<%# DataBinder.Eval(Container.DataItem, "Amount") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate>
<asp:ImageButton CommandName="Edit" ImageUrl="images/options.gif" AlternateText="Edit" CausesValidation="false" runat="server" />
<asp:ImageButton CommandName="Delete" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></ItemTemplate>
<EditItemTemplate><asp:LinkButton CommandName="Update" Text="Save" CausesValidation="false" runat="server" /> <asp:LinkButton CommandName="Cancel" Text="Cancel" CausesValidation="false" runat="server" /></EditItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<h4>Payments</h4>
<asp:Label id="lblNoPay" Text="No payments." runat="server" />
<asp:DataGrid id="dgPays" AutoGenerateColumns="false" AllowSorting="true" CssClass="grid" runat="server"><Columns>
<asp:TemplateColumn HeaderText="Date" SortExpression="1"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "PaymentDate", "{0:d}") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtDate_p" Columns="10" Text='<%# DataBinder.Eval(Container.DataItem, "PaymentDate", "{0:d}") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Description" SortExpression="2"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Description") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtDescr_p" Text='<%# DataBinder.Eval(Container.DataItem, "Description") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Amount" SortExpression="3"><ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Amount") %></ItemTemplate><EditItemTemplate><asp:TextBox id="txtAmount_p" Columns="8" Text='<%# DataBinder.Eval(Container.DataItem, "Amount") %>' runat="server" /></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate>
<asp:ImageButton CommandName="Edit" ImageUrl="images/options.gif" AlternateText="Edit" CausesValidation="false" runat="server" />
<asp:ImageButton CommandName="Delete" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></ItemTemplate>
<EditItemTemplate><asp:LinkButton CommandName="Update" Text="Save" CausesValidation="false" runat="server" /> <asp:LinkButton CommandName="Cancel" Text="Cancel" CausesValidation="false" runat="server" /></EditItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<table class="add"><tr>
<td><asp:RadioButtonList id="rblExpense" RepeatDirection="Horizontal" runat="server"><asp:ListItem Value="1" Selected="True">Expense</asp:ListItem><asp:ListItem Value="2">Payment</asp:ListItem></asp:RadioButtonList></td>
<td>Date <jsc:JSCalendarControl id="DateAdd" runat="server" /><asp:CustomValidator id="cvDateAdd" ValidationGroup="billadd" ErrorMessage="Enter a date." EnableClientScript="false" Display="Dynamic" runat="server">*</asp:CustomValidator></td>
<td>Amount <asp:TextBox id="txtAmountAdd" Columns="8" runat="server" />
<asp:RequiredFieldValidator id="rfvAmountAdd" ControlToValidate="txtAmountAdd" ErrorMessage="Enter an amount." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:RequiredFieldValidator>
<asp:CompareValidator id="cvAmountAdd" ControlToValidate="txtAmountAdd" Operator="DataTypeCheck" Type="Currency" ErrorMessage="Enter a number." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:CompareValidator>
<asp:RangeValidator id="rvAmountAdd" ControlToValidate="txtAmountAdd" Type="Currency" MinimumValue="0" MaximumValue="100000000" ErrorMessage="The amount is out of range." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:RangeValidator>
<asp:CompareValidator id="CompareValidator1" ControlToValidate="txtAmountAdd" Operator="GreaterThan" ValueToCompare="0" Type="Currency" ErrorMessage="The amount must be above 0." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:CompareValidator></td>
<td>Description <asp:TextBox id="txtDescrAdd" runat="server" />
<asp:RequiredFieldValidator id="rfvDescriptionAdd" ControlToValidate="txtDescrAdd" ErrorMessage="Enter a description." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:RequiredFieldValidator>
<asp:CompareValidator id="CompareValidator2" ControlToValidate="txtDescrAdd" Operator="NotEqual" ValueToCompare=" " ErrorMessage="Enter a description." EnableClientScript="false" ValidationGroup="billadd" Display="Dynamic" runat="server">*</asp:CompareValidator></td>
<td><sc:MyImageButton id="btnAdd" ImageUrl="images/billing_r.gif" AlternateText="Add" CausesValidation="false" runat="server" /></td>
</tr></table>
