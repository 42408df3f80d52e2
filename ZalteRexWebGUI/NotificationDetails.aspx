<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.NotificationDetails" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>Notification rule</title><link rel="stylesheet" href="style.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="scripts.js"></script></head>
<body>
<form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h1>Notification rule</h1>
<table class="cardmenu"><tr><td><sc:MyImageButton id="buttonSave_1" ImageUrl="images/back.png" AlternateText="Save and close" runat="server" /></td>
<td><sc:MyImageButton id="buttonApply_1" ImageUrl="images/up.gif" AlternateText="Apply" Visible="false" runat="server" /></td>
<td><sc:MyImageButton id="buttonDelete_1" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" Visible="false" runat="server" /></td>
<td><sc:MyImageButton id="buttonCancel_1" ImageUrl="images/down.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></td></tr></table>
<table class="card">
<tr><td>Title</td><td><asp:TextBox id="textBoxTitle" Columns="50" runat="server" />
<asp:RequiredFieldValidator id="requiredFiledValidatorTitle" ControlToValidate="textBoxTitle" ErrorMessage="Enter a title." Display="Dynamic" runat="server">Enter a title.</asp:RequiredFieldValidator></td></tr>
<tr><td></td><td><asp:CheckBox id="checkBoxDisable" Text="Disabled" runat="server" /></td></tr>
<asp:PlaceHolder id="placeHolder4Bind" runat="server">
<tr><td>Send to</td><td>
<input type="radio" name="radio" value="PM" <%# CheckedBox("PM") ? "checked" : "" %>> project members<br>
<input type="radio" name="radio" value="AU" <%# CheckedBox("AU") ? "checked" : "" %>> assigned users<br>
<input type="radio" name="radio" value="U" <%# CheckedBox("U") ? "checked" : "" %>> nobody of these<br>
<input type="checkbox" name="checkBoxManageUsers" value="on" <%# CheckedBox("MU") ? "checked" : "" %>> also these users:
<span style="<%# spanStyle %>"></span></td></tr>
</asp:PlaceHolder>
<tr><td></td><td><table><tr><td>All users<br><asp:ListBox id="listBoxBrowseUsers" DataSource='<%# ListAllUsers %>' DataTextField="DisplayName" DataValueField="UserID" Rows="6" runat="server" /></td>
<td>Added<br><asp:ListBox id="listBoxAddedUsers" DataSource='<%# ListAditionalUsers %>' DataTextField="DisplayName" DataValueField="UserID" Rows="6" runat="server" /></td></tr></table>
<input type="hidden" name="inputAddedUsers" value=""><input type="hidden" name="inputRemovedUsers" value="">
<sc:MyImageButton id="buttonAddNew" ImageUrl="images/btn_add.svg" AlternateText="Add" OnClientClick="addUsers(); return false;" CausesValidation="false" runat="server" />
<sc:MyImageButton id="buttonRemove" ImageUrl="images/btn_remove.svg" AlternateText="Remove" OnClientClick="removeUsers(); return false;" CausesValidation="false" runat="server" /></td></tr>
<tr><td><asp:Label id="labelOptions" Text="Notify on" runat="server" /></td><td>
<table class="grid"><tr><th></th><th>Add</th><th>Edit</th><th>Assign</th><th>Complete</th><th>Delete</th><th>Assignees changed</th></tr>
<asp:Repeater id="repeaterTask" DataSource='<%# taskTypes %>' runat="server"><ItemTemplate>
<tr style="background-color:#<%# SetRowColor((string)Container.DataItem) %>"><td><%# Container.DataItem %></td>
<td><input type="checkbox" name="checkBoxAdd<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "Add") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "Add") %>></td>
<td><input type="checkbox" name="checkBoxEdit<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "Edit") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "Edit") %>></td>
<td><input type="checkbox" name="checkBoxAssign<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "Assign") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "Assign") %>></td>
<td><input type="checkbox" name="checkBoxComplete<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "Complete") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "Complete") %>></td>
<td><input type="checkbox" name="checkBoxDelete<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "Delete") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "Delete") %>></td>
<td><input type="checkbox" name="checkBoxAddComment<%# Container.DataItem %>" <%# SetChecked((string)Container.DataItem, "AddComment") ? "checked" : "" %> <%# SetEnable((string)Container.DataItem, "AddComment") %>></td></tr>
</ItemTemplate></asp:Repeater></table>
<sc:MyImageButton id="buttonReset" ImageUrl="images/down.gif" AlternateText="Reset" Visible="false" runat="server" /></td></tr>
</table>
<table class="cardmenu"><tr><td><sc:MyImageButton id="buttonSave_2" ImageUrl="images/back.png" AlternateText="Save and close" runat="server" /></td>
<td><sc:MyImageButton id="buttonApply_2" ImageUrl="images/up.gif" AlternateText="Apply" Visible="false" runat="server" /></td>
<td><sc:MyImageButton id="buttonDelete_2" ImageUrl="images/delete_disabled.gif" AlternateText="Delete" Visible="false" runat="server" /></td>
<td><sc:MyImageButton id="buttonCancel_2" ImageUrl="images/down.gif" AlternateText="Cancel" CausesValidation="false" runat="server" /></td></tr></table>
</form>
</body></html>
