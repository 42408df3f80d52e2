<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.MessageBoardControl" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<asp:DataGrid id="dgMessages" AutoGenerateColumns="false" ShowHeader="false" CssClass="grid" runat="server"><Columns>
<asp:TemplateColumn><ItemTemplate><b><%# DataBinder.Eval(Container.DataItem, "PostedByName") %></b>, <%# DataBinder.Eval(Container.DataItem, "PostDate") %><br><%# DataBinder.Eval(Container.DataItem, "MessageTextHTML") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="txbEdMessageText" TextMode="MultiLine" Rows="4" Columns="60" Text='<%# DataBinder.Eval(Container.DataItem, "MessageText") %>' runat="server" />
<asp:RequiredFieldValidator id="rfvEdMessageText" ControlToValidate="txbEdMessageText" ErrorMessage="Enter the message." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator></EditItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn><ItemTemplate><asp:LinkButton CommandName="Edit" Text="Edit" CausesValidation="false" runat="server" />
<asp:ImageButton id="btnDelete" CommandName="Delete" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" CausesValidation="false" runat="server" /></ItemTemplate>
<EditItemTemplate><asp:LinkButton CommandName="Update" Text="Save" runat="server" /> <asp:LinkButton CommandName="Cancel" Text="Cancel" CausesValidation="false" runat="server" /></EditItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<p><asp:TextBox id="NewMessage" TextMode="MultiLine" Rows="4" Columns="60" runat="server" />
<asp:RequiredFieldValidator id="msgValid" ControlToValidate="NewMessage" ErrorMessage="Enter the message." Display="Dynamic" runat="server">*</asp:RequiredFieldValidator>
<sc:MyImageButton id="Post" ImageUrl="images/up.gif" AlternateText="Post" runat="server" /></p>
