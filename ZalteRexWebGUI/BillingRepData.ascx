<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.BillingRepData" AutoEventWireup="false" %>
<p><asp:Label id="lblTitle" CssClass="rtitle" Visible="false" runat="server" /> <asp:Label id="lblPrjName" runat="server" /> <asp:Label id="lblPrjType" runat="server" /> <asp:Label id="lblWithTaxes" Text="(with taxes)" runat="server" /></p>
<asp:DataGrid id="dgFixed" AutoGenerateColumns="false" ShowFooter="true" CssClass="report" Visible="false" runat="server"><HeaderStyle CssClass="report-header" /><Columns>
<asp:BoundColumn DataField="Description" HeaderText="Description" /><asp:BoundColumn DataField="Amount" HeaderText="Amount" /></Columns></asp:DataGrid>
<asp:DataGrid id="dgHourly" AutoGenerateColumns="false" ShowFooter="true" CssClass="report" Visible="false" runat="server"><HeaderStyle CssClass="report-header" /><Columns>
<asp:BoundColumn DataField="Description" HeaderText="Description" /><asp:BoundColumn DataField="Duration" HeaderText="Hours" />
<asp:BoundColumn DataField="Rate" HeaderText="Rate" /><asp:BoundColumn DataField="Amount" HeaderText="Amount" /></Columns></asp:DataGrid>
<asp:DataGrid id="dgDetailed" AutoGenerateColumns="false" ShowFooter="true" CssClass="report" Visible="false" runat="server"><HeaderStyle CssClass="report-header" /><Columns>
<asp:BoundColumn DataField="EDate" HeaderText="Date" /><asp:BoundColumn DataField="Task" HeaderText="Task" /><asp:BoundColumn DataField="Description" HeaderText="Description" />
<asp:BoundColumn DataField="Duration" HeaderText="Hours" /><asp:BoundColumn DataField="Rate" HeaderText="Rate" /><asp:BoundColumn DataField="Amount" HeaderText="Amount" /></Columns></asp:DataGrid>
