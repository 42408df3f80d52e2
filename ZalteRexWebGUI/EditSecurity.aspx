<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.EditSecurity" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="uc" TagName="Footer" Src="Footer.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Permissions</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="admin.js"></script></head>
<body id="pageBody" runat="server"><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<div id="center" runat="server">
<h2><asp:Label id="labelTitle" runat="server" /></h2>
<table id="Mypanel1" class="card" runat="server">
<tr><td id="tdRoleInfo" runat="server"><asp:Label id="labelRoleT" Text="Role:" runat="server" /> <b><asp:Label id="lblRoleName" runat="server" /></b></td></tr>
<tr><td id="tdUserInfo" runat="server">User: <b><asp:Label id="lblQUserName" runat="server" /></b></td></tr>
<tr><td id="tdProjInfo" runat="server"><asp:Label id="labelProjManT" Text="Project member:" runat="server" /> <b><asp:Label id="lblUserName" runat="server" /></b> in <b><asp:Label id="lblProjName" runat="server" /></b></td></tr>
<tr id="trHintForRole" runat="server"><td class="info">New users of this role start with these permissions.</td></tr>
<tr id="trHintForUser" runat="server"><td class="info">These are the user's own permissions; projects the user is a member of can set others.</td></tr>
<tr id="trHintForPM" runat="server"><td class="info">These permissions hold for this member in this project only.</td></tr>
<tr><td><asp:Image id="Image1" ImageUrl="images/blank.gif" runat="server" /><asp:Label id="Label3" runat="server" /><asp:Image id="Image2" ImageUrl="images/blank.gif" runat="server" />
 <sc:MyImageButton id="SaveNCloseBtn1" ImageUrl="images/btn_saveclose.svg" AlternateText="Save and close" ToolTip="Save and close" runat="server" /> <sc:MyImageButton id="SaveBtn1" ImageUrl="images/btn_save.svg" AlternateText="Save" ToolTip="Save" runat="server" /> <sc:MyImageButton id="ResetBtn1" ImageUrl="images/btn_reset.svg" AlternateText="Reset to the role's permissions" ToolTip="Reset to the role's permissions" runat="server" /> <sc:MyImageButton id="CancelBtn1" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /> <asp:HyperLink id="hlClose" NavigateUrl="javascript:window.close()" Text="Close" runat="server" /></td></tr>
<tr><td><asp:Label id="lblErr" CssClass="err" runat="server" /></td></tr>
</table>
<div id="right" runat="server"><div id="rightPanel" runat="server"><div id="CheckPanel" runat="server">
<table id="Mypanel3" class="grid" runat="server">
<tr class="gridhead"><td></td><td>Projects</td><td>Tasks</td><td>Bugs</td><td>Requests</td><td>Time entries</td></tr>
<tr class="gridhead"><td colspan="6">View</td></tr>
<tr><td>all</td><td id="ViewAllProjs" runat="server"><asp:CheckBox id="chbViewAllProjs" runat="server" /></td><td id="ViewAllTasks" runat="server"><asp:CheckBox id="chbViewAllTasks" runat="server" /></td><td id="ViewAllBugs" runat="server"><asp:CheckBox id="chbViewAllBugs" runat="server" /></td><td id="ViewAllReqs" runat="server"><asp:CheckBox id="chbViewAllReqs" runat="server" /></td><td id="ViewAllTes" runat="server"><asp:CheckBox id="chbViewAllTEs" runat="server" /></td></tr>
<tr id="ViewOwn" runat="server"><td>own</td><td><asp:CheckBox id="chbViewOwnProjs" runat="server" /></td><td id="ViewOwnTasks" runat="server"><span id="spanViewOwnTasks" runat="server"><asp:CheckBox id="chbViewOwnTasks" runat="server" /></span></td><td id="ViewOwnBugs" runat="server"><span id="spanViewOwnBugs" runat="server"><asp:CheckBox id="chbViewOwnBugs" runat="server" /></span></td><td id="ViewOwnReqs" runat="server"><span id="spanViewOwnReqs" runat="server"><asp:CheckBox id="chbViewOwnReqs" runat="server" /></span></td><td id="ViewOwnTes" runat="server"><asp:CheckBox id="chbViewOwnTEs" runat="server" /></td></tr>
<tr><td></td><td id="ViewCanAssign" colspan="5" runat="server"><asp:CheckBox id="chbCanAssign" Text="Can assign users" runat="server" /> <asp:CheckBox id="chbUsers" Text="Manage users" runat="server" /></td></tr>
<tr id="EditHeader" runat="server" class="gridhead"><td colspan="6">Edit</td></tr>
<tr id="EditBody" runat="server"><td>all</td><td id="EditAllProjs" runat="server"><asp:CheckBox id="chbEditAllProjs" runat="server" /></td><td id="EditAllTasks" runat="server"><asp:CheckBox id="chbEditAllTasks" runat="server" /></td><td id="EditAllBugs" runat="server"><asp:CheckBox id="chbEditAllBugs" runat="server" /></td><td id="EditAllReqs" runat="server"><asp:CheckBox id="chbEditAllReqs" runat="server" /></td><td>&nbsp;</td></tr>
<tr id="EditOwn" runat="server"><td>own</td><td><asp:CheckBox id="chbEditOwnProjs" runat="server" /></td><td id="EditOwnTasks" runat="server"><asp:CheckBox id="chbEditOwnTasks" runat="server" /></td><td id="EditOwnBugs" runat="server"><asp:CheckBox id="chbEditOwnBugs" runat="server" /></td><td id="EditOwnReqs" runat="server"><asp:CheckBox id="chbEditOwnReqs" runat="server" /></td><td>&nbsp;</td></tr>
<tr id="EditFooter" runat="server"><td colspan="6"></td></tr>
<tr id="AddHeader" runat="server" class="gridhead"><td colspan="6">Add</td></tr>
<tr id="AddBody" runat="server"><td>new</td><td id="AddProjs" runat="server"><asp:CheckBox id="chbAddProjs" runat="server" /></td><td id="AddTasks" runat="server"><asp:CheckBox id="chbAddTasks" runat="server" /></td><td id="AddBugs" runat="server"><asp:CheckBox id="chbAddBugs" runat="server" /></td><td id="AddReqs" runat="server"><asp:CheckBox id="chbAddReqs" runat="server" /></td><td id="AddTes" runat="server"><asp:CheckBox id="chbAddTEs" runat="server" /></td></tr>
<tr id="AddFooter" runat="server"><td colspan="6"></td></tr>
<tr id="DeleteHeader" runat="server" class="gridhead"><td colspan="6">Delete</td></tr>
<tr id="DeleteBody" runat="server"><td>all</td><td id="DeleteAllProjs" runat="server"><asp:CheckBox id="chbDeleteAllProjs" runat="server" /></td><td id="DeleteAllTasks" runat="server"><asp:CheckBox id="chbDeleteAllTasks" runat="server" /></td><td id="DeleteAllBugs" runat="server"><asp:CheckBox id="chbDeleteAllBugs" runat="server" /></td><td id="DeleteAllReqs" runat="server"><asp:CheckBox id="chbDeleteAllReqs" runat="server" /></td><td>&nbsp;</td></tr>
<tr id="DeleteOwn" runat="server"><td>own</td><td><asp:CheckBox id="chbDeleteOwnProjs" runat="server" /></td><td id="DeleteOwnTasks" runat="server"><asp:CheckBox id="chbDeleteOwnTasks" runat="server" /></td><td id="DeleteOwnBugs" runat="server"><asp:CheckBox id="chbDeleteOwnBugs" runat="server" /></td><td id="DeleteOwnReqs" runat="server"><asp:CheckBox id="chbDeleteOwnReqs" runat="server" /></td><td>&nbsp;</td></tr>
<tr id="DeleteFooter" runat="server"><td colspan="6"></td></tr>
<tr id="ReportsHeader" runat="server" class="gridhead"><td colspan="6">Reports</td></tr>
<tr id="ViewReports" runat="server"><td></td><td colspan="5"><asp:CheckBox id="chbSummRep" Text="Summary" runat="server" /> <asp:CheckBox id="chbResRep" Text="Resources" runat="server" /> <asp:CheckBox id="chbProjRep" Text="Projects" runat="server" /> <asp:CheckBox id="chbBugRep" Text="Bugs" runat="server" /> <asp:CheckBox id="chbReqRep" Text="Requests" runat="server" /> <asp:CheckBox id="chbCustRep" Text="Customer" runat="server" /></td></tr>
<tr id="ReportsFooter" runat="server"><td colspan="6"></td></tr>
</table>
</div></div></div>
<p><asp:Image id="Image3" ImageUrl="images/blank.gif" runat="server" /><asp:Label id="Label4" runat="server" /><asp:Image id="Image4" ImageUrl="images/blank.gif" runat="server" />
 <sc:MyImageButton id="SaveNCloseBtn2" ImageUrl="images/btn_saveclose.svg" AlternateText="Save and close" ToolTip="Save and close" runat="server" /> <sc:MyImageButton id="SaveBtn2" ImageUrl="images/btn_save.svg" AlternateText="Save" ToolTip="Save" runat="server" /> <sc:MyImageButton id="ResetBtn2" ImageUrl="images/btn_reset.svg" AlternateText="Reset to the role's permissions" ToolTip="Reset to the role's permissions" runat="server" /> <sc:MyImageButton id="CancelBtn2" ImageUrl="images/btn_cancel.svg" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="false" runat="server" /></p>
</div>
<uc:Footer id="Footer1" runat="server" />
</form></body></html>
