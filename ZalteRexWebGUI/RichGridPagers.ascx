<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.RichGridPagers" AutoEventWireup="false" %>
<div class="pager"><%= LinkPrev %> <%= PageInfo %> <%= LinkNext %> <asp:DropDownList id="SelectPage" AutoPostBack="true" runat="server" /></div>
