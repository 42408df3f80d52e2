<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.Footer" AutoEventWireup="false" %>
<div class="footer"><asp:HyperLink id="traceLink" NavigateUrl="Trace.axd" Text="Trace" runat="server" /></div>
