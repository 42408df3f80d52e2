<%@ Page Language="C#" Inherits="ZalteRex.Web.GUI.UserOptions" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="Banner" Src="Banner.ascx" %>
<%@ Register TagPrefix="sc" Namespace="SharedControls" Assembly="SharedControls" %>
<html><head><title>My options</title><link rel="stylesheet" href="style.css"><link rel="stylesheet" href="admin.css"><script type="text/javascript" src="menu.js"></script><script type="text/javascript" src="admin.js"></script></head>
<body><form id="mainForm" runat="server">
<uc:Banner id="Banner1" runat="server" />
<h2>My options</h2>
<asp:Label id="labelErrorMessage" CssClass="err" runat="server" />
<table id="tableShow" class="card" runat="server">
<tr><th colspan="2">Display</th></tr>
<tr><td colspan="2"><asp:CheckBox id="checkBoxPopup" Text="Show tooltips" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="checkBoxProject" Text="Show completed projects" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="checkBoxTask" Text="Show completed tasks" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="checkBoxWorkFlow" Text="Show change history" runat="server" /></td></tr>
<tr><td colspan="2"><sc:MyImageButton id="buttonApply_User" ImageUrl="images/btn_apply.svg" AlternateText="Apply" CausesValidation="false" runat="server" />
 <sc:MyImageButton id="buttonSaveAndClose_User" ImageUrl="images/btn_saveclose.svg" AlternateText="Save and close" CausesValidation="false" runat="server" />
 <sc:MyImageButton id="buttonBack_User" ImageUrl="images/btn_back.svg" AlternateText="Back" CausesValidation="false" runat="server" /></td></tr>
</table>
<table id="tablePassword" class="card" runat="server">
<tr><th colspan="2">Password</th></tr>
<tr><td>Old password</td><td><asp:TextBox id="textboxOldPwd" TextMode="Password" runat="server" />
 <asp:RequiredFieldValidator id="requiredFieldValidatorOldPwd" ControlToValidate="textboxOldPwd" ValidationGroup="pwd" ErrorMessage="Enter the old password." Text="*" runat="server" />
 <asp:Label id="labelWrongPwd" CssClass="err" Visible="false" runat="server" /></td></tr>
<tr><td>New password</td><td><asp:TextBox id="textboxNewPwd" TextMode="Password" runat="server" />
 <asp:RequiredFieldValidator id="requiredFieldValidatorNewPwd" ControlToValidate="textboxNewPwd" ValidationGroup="pwd" ErrorMessage="Enter the new password." Text="*" runat="server" /></td></tr>
<tr><td>Confirm password</td><td><asp:TextBox id="textboxConfirmPwd" TextMode="Password" runat="server" />
 <asp:RequiredFieldValidator id="requiredFieldValidatorConfirmPwd" ControlToValidate="textboxConfirmPwd" ValidationGroup="pwd" ErrorMessage="Confirm the new password." Text="*" runat="server" />
 <asp:CompareValidator id="compareValidatorNewAndConfirmPWD" ControlToValidate="textboxConfirmPwd" ControlToCompare="textboxNewPwd" ValidationGroup="pwd" ErrorMessage="The passwords differ." Text="*" runat="server" /></td></tr>
<tr><td colspan="2"><sc:MyImageButton id="buttonChangePwd" ImageUrl="images/btn_change.svg" AlternateText="Change password" ValidationGroup="pwd" runat="server" />
 <asp:Label id="labelChange" CssClass="info" Visible="false" runat="server" /></td></tr>
</table>
<table id="tableEMail" class="card" runat="server">
<tr><th colspan="2">Notification mail (SMTP)</th></tr>
<tr><td>Sender name</td><td><asp:TextBox id="textBoxName" runat="server" />
 <asp:RequiredFieldValidator id="requiredfieldvalidatorName" ControlToValidate="textBoxName" ValidationGroup="smtp" ErrorMessage="Enter the sender name." Text="*" runat="server" /></td></tr>
<tr><td>Sender address</td><td><asp:TextBox id="textBoxAddress" runat="server" />
 <asp:RequiredFieldValidator id="requiredfieldvalidatorAddress" ControlToValidate="textBoxAddress" ValidationGroup="smtp" ErrorMessage="Enter the sender address." Text="*" runat="server" /></td></tr>
<tr><td>SMTP server</td><td><asp:TextBox id="textBoxServer" runat="server" />
 <asp:RequiredFieldValidator id="requiredfieldvalidatorServer" ControlToValidate="textBoxServer" ValidationGroup="smtp" ErrorMessage="Enter the SMTP server." Text="*" runat="server" /></td></tr>
<tr><td colspan="2"><asp:CheckBox id="checkBoxPerformAccount" Text="The server needs an account" runat="server" /></td></tr>
<tr><td>Account</td><td><asp:TextBox id="textBoxAccount" runat="server" /></td></tr>
<tr><td>Password</td><td><asp:TextBox id="textBoxPwd" TextMode="Password" runat="server" /></td></tr>
<tr><td colspan="2"><sc:MyImageButton id="buttonApply_EMail" ImageUrl="images/btn_apply.svg" AlternateText="Apply" ValidationGroup="smtp" runat="server" />
 <sc:MyImageButton id="buttonSaveAndClose_EMail" ImageUrl="images/btn_saveclose.svg" AlternateText="Save and close" ValidationGroup="smtp" runat="server" />
 <sc:MyImageButton id="buttonBack_EMail" ImageUrl="images/btn_back.svg" AlternateText="Back" CausesValidation="false" runat="server" />
 <asp:Label id="labelNotifSettingsChangedMsg" Visible="false" runat="server" /></td></tr>
</table>
</form></body></html>
