<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.WflHistory" AutoEventWireup="false" %>
<h3>History</h3>
<asp:DataGrid id="dgHistory" AutoGenerateColumns="false" CssClass="grid" runat="server"><Columns>
<asp:BoundColumn HeaderText="Date" DataField="EntryDate" />
<asp:BoundColumn HeaderText="Action" DataField="Action" />
<asp:BoundColumn HeaderText="User" DataField="DisplayName" />
<asp:BoundColumn HeaderText="Description" DataField="Description" />
</Columns></asp:DataGrid>
<table id="tblNoData" class="nodata" runat="server"><tr><td>No history.</td></tr></table>
