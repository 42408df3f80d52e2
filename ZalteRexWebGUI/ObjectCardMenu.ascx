<%@ Control Language="C#" Inherits="ZalteRex.Web.GUI.ObjectCardMenu" AutoEventWireup="false" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<table class="cardmenu" cellspacing="2"><tr>
<td id="tdSave" runat="server"><sc:MyImageButton id="Save" AlternateText="Save" runat="server" /></td>
<td id="tdSaveNClose" runat="server"><sc:MyImageButton id="SaveNClose" AlternateText="Save and close" runat="server" /></td>
<td id="tdSaveNAdd" runat="server"><sc:MyImageButton id="SaveNAdd" AlternateText="Save and add" runat="server" /></td>
<td id="tdDelete" runat="server"><sc:MyImageButton id="Delete" AlternateText="Delete" CausesValidation="false" runat="server" /></td>
<td id="tdCancel" runat="server"><sc:MyImageButton id="Cancel" AlternateText="Cancel" CausesValidation="false" runat="server" /></td>
<td><asp:HyperLink id="hlPrev" Text="Previous" runat="server" /> <asp:HyperLink id="hlNext" Text="Next" runat="server" /></td>
</tr></table>
