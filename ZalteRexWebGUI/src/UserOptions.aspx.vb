''' <summary>
''' Code-behind for a user-settings page with three panels: display preferences, password change,
''' and mail-server (SMTP) settings. Page_Load fills the preference checkboxes and, for callers in
''' role "1", the SMTP fields on the first request only, so that postback values survive; it also
''' hides panels the caller may not see. The click handlers store data through DoSave, DoSaveSMTP or
''' the password routine, and the save-and-close buttons call GoBack only after a successful save.
''' Page_PreRender runs after every handler and settles which credential fields are enabled. The
''' session flag "_IsUserOptionsPage" is reset on each load and set only by the user save-and-close
''' path.
''' </summary>
Public Class UserOptions
    Inherits ZalteRex.Common.LocalizedPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents requiredfieldvalidatorServer As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents requiredfieldvalidatorAddress As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents requiredfieldvalidatorName As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents textBoxPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents textBoxAccount As System.Web.UI.WebControls.TextBox
    Protected WithEvents textBoxServer As System.Web.UI.WebControls.TextBox
    Protected WithEvents textBoxAddress As System.Web.UI.WebControls.TextBox
    Protected WithEvents textBoxName As System.Web.UI.WebControls.TextBox
    Protected WithEvents labelChange As System.Web.UI.WebControls.Label
    Protected WithEvents buttonChangePwd As SharedControls.MyImageButton
    Protected WithEvents labelWrongPwd As System.Web.UI.WebControls.Label
    Protected WithEvents compareValidatorNewAndConfirmPWD As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents requiredFieldValidatorConfirmPwd As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents requiredFieldValidatorNewPwd As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents buttonApply_EMail As SharedControls.MyImageButton
    Protected WithEvents buttonSaveAndClose_EMail As SharedControls.MyImageButton
    Protected WithEvents buttonBack_EMail As SharedControls.MyImageButton
    ''' <summary>
    ''' Status label for SMTP saves: DoSaveSMTP shows it in blue on success and in red on failure.
    ''' </summary>
    Protected WithEvents labelNotifSettingsChangedMsg As System.Web.UI.WebControls.Label
    Protected WithEvents tableShow As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tablePassword As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tableEMail As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents checkBoxPopup As System.Web.UI.WebControls.CheckBox
    Protected WithEvents requiredFieldValidatorOldPwd As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents checkBoxProject As System.Web.UI.WebControls.CheckBox
    Protected WithEvents checkBoxTask As System.Web.UI.WebControls.CheckBox
    Protected WithEvents checkBoxWorkFlow As System.Web.UI.WebControls.CheckBox
    Protected WithEvents buttonApply_User As SharedControls.MyImageButton
    Protected WithEvents buttonSaveAndClose_User As SharedControls.MyImageButton
    ''' <summary>
    ''' Runs after the click handlers, so the enabled state set here is what the browser receives.
    ''' It overrides the disabling done in BindSMTPInfo and keeps the account and password boxes in
    ''' step with the checkbox on every postback.
    ''' </summary>
    Private Sub Page_PreRender1(sender As Object, e As System.EventArgs) Handles Me.PreRender
        ' Adds a client-side onclick handler, toggleSMTPFields, so the checkbox can switch the
        ' fields in the browser without a postback.
        checkBoxPerformAccount.Attributes.Add("onclick", "toggleSMTPFields()")
        textBoxAccount.Enabled = checkBoxPerformAccount.Checked
        textBoxPwd.Enabled = checkBoxPerformAccount.Checked
        ' In demo mode all three password boxes are disabled, so their contents are not posted
        ' back.
        If ZalteRex.Common.Configuration.IsDemo Then
            textboxOldPwd.Enabled = False
            textboxNewPwd.Enabled = False
            textboxConfirmPwd.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' Its checked state decides whether DoSaveSMTP stores the account and password or blanks them.
    ''' </summary>
    Protected WithEvents checkBoxPerformAccount As System.Web.UI.WebControls.CheckBox
    Protected WithEvents buttonBack_User As SharedControls.MyImageButton
    Protected WithEvents labelErrorMessage As System.Web.UI.WebControls.Label
    Protected WithEvents textboxOldPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents textboxNewPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents textboxConfirmPwd As System.Web.UI.WebControls.TextBox

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every load. Only ButtonSaveAndClose_User_Click sets it to True, right before
        ' leaving the page.
        Session("_IsUserOptionsPage") = False ' ne az oldal hanem a felszletre lp legDoSave() utn

        ' Loaded only on the first request; on a postback this would overwrite what the user just
        ' ticked before DoSave reads it.
        If Not IsPostBack Then
            With CurrentUser.UserOptions
                Me.checkBoxPopup.Checked = .Tooltips
                Me.checkBoxProject.Checked = .ShowCompletedPjs
                Me.checkBoxTask.Checked = .ShowCompletedTasks
                Me.checkBoxWorkFlow.Checked = .ShowWflHistory
            End With
        End If

        ' Only an explicit Denied result hides the display-preferences table; any other result
        ' leaves it visible.
        If PermissionSystem.PermissionService.DemandListRight(CurrentUser, PermissionSystem.ObjectTypeEnum.User) = PermissionSystem.SecurityDemandListResultEnum.Denied Then
            Me.tableShow.Visible = False
        End If

        ' The SMTP panel exists only for role "1". DoSaveSMTP repeats this check, so a direct
        ' postback from another role also stores nothing.
        If ZalteRex.Web.Security.TTSecurity.IsInRole("1") Then
            If Not IsPostBack Then BindSMTPInfo()
            Me.tableEMail.Visible = True
        Else
            Me.tableEMail.Visible = False
        End If

        If ZalteRex.Common.Configuration.IsDemo Then
            ' Only the page's direct child controls are passed in this loop.
            For Each c As System.Web.UI.Control In Me.Controls
                FixDemoMode(c)
            Next
        End If
    End Sub

    Private Sub BindSMTPInfo()
        ' Afterwards the account text decides the checkbox. Example: if the stored account is
        ' empty, the box is unchecked and both credential fields are disabled until PreRender
        ' applies the checkbox state again.
        DataFacade.Operations.DACUserOps.PopulateSMTPSettings(Me.textBoxName.Text, Me.textBoxAddress.Text, Me.textBoxServer.Text, Me.textBoxAccount.Text, Me.textBoxPwd.Text)

        If Me.textBoxAccount.Text <> "" Then
            Me.checkBoxPerformAccount.Checked = True
        Else
            Me.checkBoxPerformAccount.Checked = False
            Me.textBoxAccount.Enabled = False
            Me.textBoxPwd.Enabled = False
        End If
    End Sub

    Private Sub FixDemoMode(ByVal control As System.Web.UI.Control)

    End Sub

    ''' <summary>
    ''' Updates the in-memory CurrentUser first, so the rest of this request sees the new choices.
    ''' It then stores them under CurrentUser.UserID and cleans up cached items. It has only one
    ''' return, True, so a caller's check on the result always passes unless an exception is thrown.
    ''' </summary>
    Private Function DoSave() As Boolean
        CurrentUser.UserOptions.Tooltips = Me.checkBoxPopup.Checked
        CurrentUser.UserOptions.ShowCompletedPjs = Me.checkBoxProject.Checked
        CurrentUser.UserOptions.ShowCompletedTasks = Me.checkBoxTask.Checked
        CurrentUser.UserOptions.ShowWflHistory = Me.checkBoxWorkFlow.Checked

        BusinessLogic.Operations.UserOptionsService.Mapper.SaveUserOptions( _
                    Me.checkBoxPopup.Checked, _
                    Me.checkBoxProject.Checked, _
                    Me.checkBoxTask.Checked, _
                    Me.checkBoxWorkFlow.Checked, _
                CurrentUser.UserID)

        ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()
        Return True
    End Function

    ''' <summary>
    ''' Returns False when the caller lacks role "1", the name or address is empty, or storing
    ''' fails. The outcome of storing is also shown in the status label.
    ''' </summary>
    Private Function DoSaveSMTP() As Boolean
        If Not ZalteRex.Web.Security.TTSecurity.IsInRole("1") Then
            Return False
        End If

        ' The validators are run explicitly on the server, because the page-wide validation result
        ' is not consulted here.
        Me.requiredfieldvalidatorName.Validate()
        Me.requiredfieldvalidatorAddress.Validate()
        If (Me.requiredfieldvalidatorName.IsValid = False) Or (Me.requiredfieldvalidatorAddress.IsValid = False) Then
            Return False
        End If

        ' The two branches differ only in the credentials they pass. When the checkbox is
        ' unchecked, empty account and password are stored, so any earlier credentials are
        ' removed.
        If checkBoxPerformAccount.Checked Then
            If BusinessLogic.Operations.UserOptionsService.Mapper.SaveSMTPSettings(Me.textBoxName.Text, Me.textBoxAddress.Text, Me.textBoxServer.Text, Me.textBoxAccount.Text, Me.textBoxPwd.Text) Then
                Me.labelNotifSettingsChangedMsg.Visible = True
                Me.labelNotifSettingsChangedMsg.Text = Me.RM.GetResourceString("successSMTPChange")
                Me.labelNotifSettingsChangedMsg.ForeColor = Drawing.Color.Blue
            Else
                Me.labelNotifSettingsChangedMsg.Visible = True
                Me.labelNotifSettingsChangedMsg.Text = Me.RM.GetResourceString("failureSMTPChange")
                Me.labelNotifSettingsChangedMsg.ForeColor = Drawing.Color.Red
                Return False
            End If
        Else

            If BusinessLogic.Operations.UserOptionsService.Mapper.SaveSMTPSettings(Me.textBoxName.Text, Me.textBoxAddress.Text, Me.textBoxServer.Text, "", "") Then
                Me.labelNotifSettingsChangedMsg.Visible = True
                Me.labelNotifSettingsChangedMsg.Text = Me.RM.GetResourceString("successSMTPChange")
                Me.labelNotifSettingsChangedMsg.ForeColor = Drawing.Color.Blue
            Else
                Me.labelNotifSettingsChangedMsg.Visible = True
                Me.labelNotifSettingsChangedMsg.Text = Me.RM.GetResourceString("failureSMTPChange")
                Me.labelNotifSettingsChangedMsg.ForeColor = Drawing.Color.Red
                Return False
            End If
        End If

        Return True
    End Function

    ' saving only the user options
    Private Sub ButtonApply_User_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonApply_User.Click
        DoSave()
    End Sub

    ' saving only the user options
    Private Sub ButtonSaveAndClose_User_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSaveAndClose_User.Click
        If DoSave() Then
            ' Set only after DoSave has run, because every Page_Load resets this flag to False.
            Session("_IsUserOptionsPage") = True ' visszalps a User.aspx re ezrt DoSave utn llt be
            Me.GoBack()
        End If
    End Sub

    Private Sub ButtonChangePwd_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonChangePwd.Click
        ' All four validators run before the old-password check, so their messages render even
        ' when that check fails.
        requiredFieldValidatorConfirmPwd.Validate()
        requiredFieldValidatorNewPwd.Validate()
        requiredFieldValidatorOldPwd.Validate()
        compareValidatorNewAndConfirmPWD.Validate()
        ' The typed old password is encrypted and compared with the stored value. A mismatch shows
        ' err15 and stops, whatever the validators report.
        If CurrentUser.Password <> ZalteRex.Web.Security.TTSecurity.Encrypt(Me.textboxOldPwd.Text) Then
            Me.labelWrongPwd.Text = Me.RM.GetResourceString("err15")
            Me.labelWrongPwd.Visible = True
            Exit Sub
        Else
            ' Any failed validator, including a mismatch between the new and confirmation fields,
            ' stops here without saving.
            If (Me.requiredFieldValidatorConfirmPwd.IsValid = False) Or (Me.requiredFieldValidatorNewPwd.IsValid = False) Or (Me.requiredFieldValidatorOldPwd.IsValid = False) Or (Me.compareValidatorNewAndConfirmPWD.IsValid) = False Then
                Exit Sub
            Else
                If Me.textboxNewPwd.Text IsNot String.Empty Then
                    CurrentUser.Password = ZalteRex.Web.Security.TTSecurity.Encrypt(Me.textboxNewPwd.Text)
                End If
                ' Saves the whole CurrentUser object, not only the password, then confirms with
                ' "passch" and clears the old-password box.
                BusinessLogic.Operations.UserService.Mapper.Save(CurrentUser)
                Me.labelChange.Text = Me.RM.GetResourceString("passch")
                Me.labelChange.Visible = True
                Me.textboxOldPwd.Text = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' One handler serves the back buttons of both the user panel and the e-mail panel.
    ''' </summary>
    Private Sub ButtonBack_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonBack_User.Click, buttonBack_EMail.Click
        Me.GoBack()
    End Sub

    Private Sub ButtonSaveAndClose_EMail_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonSaveAndClose_EMail.Click
        ' Leaves the page only when DoSaveSMTP returns True, that is, after a successful store.
        If DoSaveSMTP() Then
            Me.GoBack()
        End If
    End Sub

    Private Sub ButtonApply_EMail_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonApply_EMail.Click
        ' The result is ignored; the status label set inside DoSaveSMTP reports the outcome.
        DoSaveSMTP()
    End Sub
End Class
