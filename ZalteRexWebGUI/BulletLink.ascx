<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.BulletLinkControl" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<span class="bullet"><sc:MyImageButton id="ImageButton" ImageUrl="images/blank.gif" runat="server" /><asp:HyperLink id="HyperLink" runat="server"><asp:Label id="lblHyperLink" runat="server" /></asp:HyperLink></span>
