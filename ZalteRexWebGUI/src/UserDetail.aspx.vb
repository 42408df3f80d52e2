' Adds or edits one user record and enforces the licence limits on how many users and
' limited-access customers may be enabled. On every request Page_Load calls Create and
' InitObjectCardIterator. Bind runs on the first request only and fills the form, either by
' merging tables into the userEntity dataset when editing or by filling the controls directly when
' adding. FilterRoles narrows the role list using counts cached in _userCount and _viewerCount.
' PreRender then sets which buttons show and why a user cannot be deleted. The shared menu handler
' validates, saves or deletes, and then leaves the page or stays on it and registers the client
' role-rate array again.
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.Security
Imports ZalteRex.Licensing
Imports System.Data
Imports Solvetix.Core

Public Class UserDetail
    Inherits ObjectCardPage
#Region "Control Declarations"
    Protected WithEvents bottomButtons As ObjectCardMenu
    Protected WithEvents CompareValidator2 As CompareValidator
    Protected WithEvents CompareValidator1 As CompareValidator
    Protected WithEvents Table4 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents RequiredFieldValidator4 As RequiredFieldValidator
    Protected WithEvents HourlyRate As System.Web.UI.WebControls.TextBox
#End Region
    ''' <summary>
    ''' Typed dataset that holds the page's user, role and customer tables; InitializeComponent
    ''' creates it with an en-US locale, and Bind merges tables into it in edit mode.
    ''' </summary>
    Protected WithEvents userEntity As UserSchema
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub


    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.userEntity = New UserSchema
        CType(Me.userEntity, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'userEntity
        '
        Me.userEntity.DataSetName = "UserSchema"
        Me.userEntity.Locale = New System.Globalization.CultureInfo("en-US")
        CType(Me.userEntity, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Protected WithEvents UserStatus As RadioButtonList
    Protected WithEvents Requiredfieldvalidator2 As RequiredFieldValidator
    Protected WithEvents EmailError As Label
    Protected WithEvents RequiredFieldValidator1 As RequiredFieldValidator
    Protected WithEvents revEmail As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents ConfirmPassword As System.Web.UI.WebControls.TextBox
    Protected WithEvents topButtons As ObjectCardMenu
    Protected WithEvents comvPasswords As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents Roles As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rfvDisName As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents validateCustomer As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents Email As System.Web.UI.WebControls.TextBox
    Protected WithEvents UserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents valSummary As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents Password As System.Web.UI.WebControls.TextBox
    Protected WithEvents DisplayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblCantDelete As System.Web.UI.WebControls.Label
    Protected WithEvents CustomvalidatorVisibility As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents CustList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents validateUserName As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents validateDisplayName As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents removalReason As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents validatePwd As System.Web.UI.WebControls.RequiredFieldValidator

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' New, unsaved user that EditedUser returns in add mode; SaveObject fills it and hands it to
    ''' the base class through _entity.
    ''' </summary>
    Private _user As New User
    Public ReadOnly Property EditedUser() As User
        Get
            ' Any mode other than Add or Edit matches no case, so the property returns Nothing.
            Select Case PageMode
                Case ObjectCardPageMode.Add
                    Return _user
                Case ObjectCardPageMode.Edit
                    Return CType(Entity, User)
            End Select
        End Get
    End Property

    Private _allowedCompanies As CustomerDetailsCollection = Nothing
    ''' <summary>
    ''' Built lazily on first read and cached until the setter replaces it; setting Nothing makes
    ''' the next read rebuild it.
    ''' </summary>
    Public Property AllowedCompanies() As CustomerDetailsCollection
        Get
            If _allowedCompanies Is Nothing Then
                _allowedCompanies = New CustomerDetailsCollection
                Dim dt As DataTable = CustomerService.CustomerMapper.RequestFullList()

                If Not dt Is Nothing Then
                    For Each customerRow As DataRow In dt.Rows
                        ' Only customers whose status column is True are offered.
                        If customerRow("status") = True Then
                            Dim customer As New CustomerDetails
                            customer.CustomerID = customerRow("CustomerId")
                            customer.CompanyName = customerRow("CompanyName")
                            _allowedCompanies.Add(customer)
                        End If
                    Next
                End If
                ' When editing, the user's own customer is appended even if it is inactive, so the
                ' current assignment stays listed. For example, a user tied to customer 7 whose
                ' status is False: the loop skips 7, FindByID(7) returns Nothing, and 7 is fetched
                ' and added.
                If PageMode = ObjectCardPageMode.Edit Then
                    If EditedUser.CustomerID > 0 Then
                        If _allowedCompanies.FindByID(EditedUser.CustomerID) Is Nothing Then
                            Dim customer As New CustomerDetails
                            customer.CustomerID = EditedUser.CustomerID
                            customer.CompanyName = CType(CustomerService.CustomerMapper.Find(EditedUser.CustomerID), CustomerDetails).CompanyName
                            _allowedCompanies.Add(customer)
                        End If
                    End If
                End If
            End If
            Return _allowedCompanies
        End Get
        Set(ByVal Value As CustomerDetailsCollection)
            _allowedCompanies = Value
        End Set
    End Property
    Dim _fp As New FeatureProtector
    Public ReadOnly Property IsViewerAllowed() As Boolean
        Get
            ' Limited-access customers can be created at all only when the licence allows more
            ' than zero of them.
            Return IIf(_fp.Protector.MaxCustomers > 0, True, False)
        End Get
    End Property
    ''' <summary>
    ''' -1 means "not counted yet"; the first read queries the user list and caches the count for
    ''' the rest of the request.
    ''' </summary>
    Dim _viewerCount As Integer = -1
    Property ViewerCount() As Integer
        Get
            If _viewerCount = -1 Then
                Dim dt As DataTable = UserService.RequestList(Me.CurrentUser)
                ' Counts only enabled users whose role name is exactly 'Customer - Limited
                ' Access'; UserCount uses the complementary filter, so each enabled user falls
                ' into one of the two counts.
                dt.DefaultView.RowFilter = "Enabled = true AND RoleName = 'Customer - Limited Access'"
                _viewerCount = dt.DefaultView.Count
            End If
            Return _viewerCount
        End Get
        Set(ByVal Value As Integer)
            _viewerCount = Value
        End Set
    End Property
    Dim _userCount As Integer = -1
    Property UserCount()
        Get
            If _userCount = -1 Then
                Dim dt As DataTable = UserService.RequestList(Me.CurrentUser)
                dt.DefaultView.RowFilter = "Enabled = true AND RoleName <> 'Customer - Limited Access'"
                _userCount = dt.DefaultView.Count
            End If
            Return _userCount
        End Get
        Set(ByVal Value)
            _userCount = Value
        End Set
    End Property
    ''' <summary>
    ''' Works out whether the licence still has room for another limited-access customer and another
    ''' user, then filters the role table's DefaultView to the roles the form may offer. For
    ''' example, MaxUsers 5 with UserCount 5 makes enableUserPossibility False, so only the customer
    ''' role remains.
    ''' </summary>
    Public Sub FilterRoles(ByRef source As DataTable)

        Dim enableCustomerPossibility As Boolean = IsViewerAllowed And ViewerCount < _fp.Protector.MaxCustomers
        Dim enableUserPossibility As Boolean = UserCount < _fp.Protector.MaxUsers
        ' When adding and neither kind of account fits the licence, the page is left entirely.
        If Not enableCustomerPossibility And Not enableUserPossibility And PageMode = ObjectCardPageMode.Add Then
            RemovePageFromHistory(Page.Request.Url.AbsolutePath, Nothing)
            ' Passing True ends the response, so the filters below do not run after the redirect.
            Response.Redirect("UserList.aspx", True)
        End If
        ' Hides the customer role when no viewer slot is left, either while adding or while
        ' editing a user who is not already a customer; an existing customer keeps the role.
        ' AndAlso ensures Role is read only when RoleID is above zero.
        If (Not enableCustomerPossibility And PageMode = ObjectCardPageMode.Add) OrElse (Not enableCustomerPossibility AndAlso EditedUser.RoleID > 0 AndAlso EditedUser.Role.Name.ToUpper <> "Customer - Limited Access".ToUpper) Then
            source.DefaultView.RowFilter = String.Format("Name <> '{0}' ", "Customer - Limited Access")
        End If
        ' The opposite case: with no user slot left, only the customer role is shown. In edit mode
        ' the two role-name tests exclude each other, and in add mode having both true has already
        ' redirected, so at most one RowFilter assignment takes effect.
        If (Not enableUserPossibility And PageMode = ObjectCardPageMode.Add) OrElse (Not enableUserPossibility AndAlso EditedUser.RoleID > 0 AndAlso EditedUser.Role.Name.ToUpper = "Customer - Limited Access".ToUpper) Then
            source.DefaultView.RowFilter = String.Format("Name = '{0}' ", "Customer - Limited Access")
        End If

    End Sub
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Create(UserService.Mapper)
        ' The previous and next links of both menus are passed together, so the top and bottom
        ' menus move through users alike.
        Me.InitObjectCardIterator(IteratedPage.PageTypeEnum.User, New HyperLink() {Me.topButtons.PrevHL, Me.bottomButtons.PrevHL}, New HyperLink() {Me.topButtons.NextHL, Me.bottomButtons.NextHL})
        If Not Page.IsPostBack Then
            Bind()
            If PageMode = ObjectCardPageMode.Edit Then
                ' Data binding rebuilds CustList's items, so the blank entry is inserted
                ' afterwards, at index 0.
                Me.DataBind()
                CustList.Items.Insert(0, "")
                ' The integer is tested as a Boolean, so zero selects the blank entry;
                ' Int32.MinValue is also mapped to blank.
                If EditedUser.CustomerID Then
                    If EditedUser.CustomerID <> Int32.MinValue Then
                        CustList.SelectedValue = EditedUser.CustomerID
                    Else
                        CustList.SelectedValue = ""
                    End If
                Else
                    CustList.SelectedValue = ""
                End If
            End If
        End If
    End Sub

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Added on every render because attributes set here are not kept across postbacks.
        Roles.Attributes.Add("onchange", "changeRoleRate()")
        Select Case PageMode
            Case ObjectCardPageMode.Add
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                Me.UserStatus.Enabled = False
            Case ObjectCardPageMode.Edit
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
                Dim i
                ' Users listed in UsersCanNotEditRemove may still be edited, but their role cannot
                ' be changed.
                For i = 0 To UserService.UsersCanNotEditRemove.Length - 1
                    If EditedUser.UserID = UserService.UsersCanNotEditRemove(i) Then

                        Roles.Enabled = False
                    End If
                Next

                ' Table4 appears only when the selected role is the limited-access customer role;
                ' the comparison trims the text and ignores case.
                If Roles.SelectedItem.Text.Trim.ToUpper = "Customer - Limited Access".ToUpper Then
                    Table4.Visible = True
                Else
                    Table4.Visible = False
                End If
        End Select


        ' A user viewing their own record can never delete it, and the reason panel shows resource
        ' "mes15".
        If EditedUser.UserID = TTSecurity.GetUserID Then
            topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
            bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
            removalReason.Visible = True
            lblCantDelete.Text = RM.GetResourceString("mes15")

        Else

            If PageMode = ObjectCardPageMode.Edit Then
                ' Whether deletion is allowed decides both the delete buttons and whether the
                ' reason panel shows.
                Dim canDelete As Boolean = UserService.CanRemove(EditedUser.UserID)


                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = canDelete
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = canDelete

                Me.removalReason.Visible = Not canDelete

                ' A role ID of 2 gets a fixed message instead of the list of related records built
                ' below.
                If EditedUser.RoleID = 2 Then
                    Me.lblCantDelete.Text = RM.GetResourceString("mes16")
                Else

                    Dim entName As String = String.Empty
                    ' Collects a label for each kind of related record the user appears in. Checks
                    ' 0 and 2 produce the same "bg" label, and check 2 runs only when check 0
                    ' added nothing, so the label appears at most once.
                    entName = CType(IIf(UserService.HasUser(0, EditedUser.UserID), RM.GetResourceString("bg").ToLower & ", ", ""), String)
                    If entName = "" Then
                        entName &= CType(IIf(UserService.HasUser(2, EditedUser.UserID), RM.GetResourceString("bg").ToLower & ", ", ""), String)
                    End If
                    entName &= CType(IIf(UserService.HasUser(1, EditedUser.UserID), RM.GetResourceString("ts").ToLower & ", ", ""), String)

                    entName &= CType(IIf(UserService.HasUser(3, EditedUser.UserID), RM.GetResourceString("te").ToLower & "   ", ""), String)

                    ' The "mes17" text comes first, and the formatted "mes14" list is appended
                    ' after it.
                    If UserService.HasUser(4, EditedUser.UserID) Then
                        Me.lblCantDelete.Text = RM.GetResourceString("mes17")
                    Else
                        Me.lblCantDelete.Text = String.Empty
                    End If

                    If entName <> "" Then
                        ' Removes the last two characters to drop the trailing ", ". For example,
                        ' "bg, ts, " becomes "bg, ts", which is then inserted into "mes14" as its
                        ' {0}.
                        entName = Left(entName, entName.Length - 2)
                        Me.lblCantDelete.Text &= String.Format(RM.GetResourceString("mes14"), entName)
                    End If
                End If
            Else
                ' Add mode has no record to protect, so the reason panel stays hidden.
                removalReason.Visible = False

            End If
        End If

        ' If the client confirm returns false, the delete postback is cancelled.
        topButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('{REMOVE_USER}');")
        bottomButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('{REMOVE_USER}');")
    End Sub

    ''' <summary>
    ''' Registers a client array "roleRates" holding the HourlyRate of each role in the order of the
    ''' given view. It is fed the same filtered view that fills the role list, so the positions line
    ''' up. For example, roles with rates 10 and 25 give "10,25", and an empty view gives an empty
    ''' string.
    ''' </summary>
    Private Sub CreateRoleRatesArray(ByVal roleList As DataView)
        Dim roleRates As String = ""
        Dim i As Integer = 0
        For Each rowView As DataRowView In roleList
            roleRates &= rowView("HourlyRate").ToString
            If i <> roleList.Count - 1 Then
                roleRates &= ","
            End If
            i += 1
        Next
        Me.RegisterArrayDeclaration("roleRates", roleRates)
    End Sub

    Public Overrides Sub Bind()
        MyBase.Bind()
        ' The tables are renamed so that Merge matches them to the typed tables of userEntity by
        ' name.
        objectCard.Tables(0).TableName = "TT_Users"
        objectCard.Tables(1).TableName = "TT_Roles"

        Dim table As DataTable = CustomerService.CustomerMapper.RequestFullList()
        If Not table Is Nothing Then
            table.TableName = "TT_CustomerDetails"
            userEntity.Merge(table)
        End If
        If Me.PageMode = ObjectCardPageMode.Edit Then
            userEntity.Merge(objectCard)
            ' When editing, the password field may stay blank; SaveObject then keeps the stored
            ' password.
            Me.validatePwd.Enabled = False
            FilterRoles(userEntity.TT_Roles)

            CreateRoleRatesArray(userEntity.TT_Roles.DefaultView)
        Else
            CustList.DataBind()
            CustList.Items.Insert(0, "")
            ' A custID query parameter preselects a customer; if it is absent, the blank entry is
            ' selected.
            Dim custID As String = Me.Request.Params("custID")
            If custID Is Nothing Then custID = ""
            CustList.SelectedValue = custID
            validatePwd.Enabled = True
            Dim tb As DataTable = RoleService.RequestList
            tb.TableName = "TT_Roles"
            FilterRoles(tb)
            ' In add mode the role list is filled by hand from the filtered view rather than by
            ' data binding.
            For Each row As DataRowView In tb.DefaultView
                Roles.Items.Add(New ListItem(row("Name"), row("RoleID")))
            Next

            CreateRoleRatesArray(tb.DefaultView)
            UserStatus.SelectedValue = "True"
            ' Starts the rate at the first offered role's rate, which requires the filtered view
            ' to hold at least one role.
            HourlyRate.Text = tb.DefaultView().Item(0).Item("HourlyRate")
        End If
    End Sub

    ''' <summary>
    ''' Handles both menus. The first Select performs the action, and the second decides whether to
    ''' leave the page or stay on it.
    ''' </summary>
    Private Sub bottomButtons_ButtonClicked(ByVal sender As Object, ByVal e As ObjectCardMenu.ButtonClickedEventArgs) Handles bottomButtons.ButtonClicked, topButtons.ButtonClicked
        Select Case e.Button

            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.SaveAndAdd, ObjectCardMenu.ButtonType.Apply
                Me.Validate()
                ' The password match is forced here as well, which marks the page invalid even
                ' when the client compare did not run.
                If Password.Text <> ConfirmPassword.Text Then
                    comvPasswords.IsValid = False
                End If

                If Not Me.IsValid Then
                    ' Bind does not run on postback, so the client rate array must be registered
                    ' again whenever the page is redisplayed.
                    RegisterRoleRates()
                    Exit Sub
                End If

                SaveObject()

            Case ObjectCardMenu.ButtonType.Delete
                DeleteObject()
                ' Removes the deleted user's card from the history so that going back does not
                ' return to it.
                RemovePageFromHistory(Page.Request.Url.AbsolutePath, "?id=" & EditedUser.UserID)
        End Select

        Select Case e.Button

            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.Delete, ObjectCardMenu.ButtonType.Cancel
                GoBack()

            Case ObjectCardMenu.ButtonType.SaveAndAdd

                UserName.Text = ""
                DisplayName.Text = ""
                Email.Text = ""
                Password.Text = ""
                ConfirmPassword.Text = ""
                ' Resets the cached counts so that the FilterRoles call inside RegisterRoleRates
                ' recounts with the user just saved.
                UserCount = -1
                ViewerCount = -1
                RegisterRoleRates()
            Case ObjectCardMenu.ButtonType.Apply
                RegisterRoleRates()
        End Select
    End Sub

    ' Registers the roleRates array of the roles the form offers, for a postback that stays on the page.
    Private Sub RegisterRoleRates()
        ' Requests the roles again, because on a postback no bound role table from Bind is
        ' available here.
        Dim roleList As DataTable = RoleService.RequestList
        roleList.TableName = "TT_Roles"
        FilterRoles(roleList)
        CreateRoleRatesArray(roleList.DefaultView)
    End Sub

    ''' <summary>
    ''' Copies the form into EditedUser, fills in password and permissions according to the mode,
    ''' saves through the base class, and then updates the related data that depends on the save.
    ''' </summary>
    Protected Overrides Sub SaveObject()
        Dim hRate As Decimal = Convert.ToDecimal(HourlyRate.Text.Trim)
        With EditedUser
            .UserName = UserName.Text.Trim
            .Email = Email.Text.Trim
            .DisplayName = TTSecurity.CleanStringRegex(DisplayName.Text.Trim)
            .HourlyRate = hRate
            ' The previous role is captured before it is overwritten, so Edit mode can tell
            ' whether the role changed.
            Dim oldRole As Integer = .RoleID
            .RoleID = CType(Roles.SelectedValue, Integer)
            ' A blank customer selection is stored as 0, which the rest of the page treats as "no
            ' customer".
            If CustList.SelectedValue <> "" Then
                .CustomerID = Convert.ToInt32(CustList.SelectedValue)
            Else
                .CustomerID = 0
            End If
            Select Case PageMode
                Case ObjectCardPageMode.Add
                    ' Makes the new user the entity that MyBase.SaveObject persists.
                    _entity = EditedUser
                    .UserID = 0
                    .Password = TTSecurity.Encrypt(Password.Text)

                    .Enabled = Convert.ToBoolean(UserStatus.SelectedValue)
                    ' A new user starts with the permissions of their role.
                    .PermissionXML = .Role.PermissionXML
                Case ObjectCardPageMode.Edit
                    .UserID = objectId

                    ' The stored record supplies the values the form cannot show: the encrypted
                    ' password and the current permissions.
                    Dim _userActual As User = UserService.Mapper.Find(objectId)
                    If Password.Text.Trim = String.Empty Then
                        .Password = _userActual.Password
                    Else
                        .Password = TTSecurity.Encrypt(Password.Text)
                    End If
                    .Enabled = Convert.ToBoolean(UserStatus.SelectedValue)
                    ' Permissions are reset to the role's defaults only when the role changes;
                    ' otherwise the user's stored permissions are kept.
                    If .RoleID <> oldRole Then
                        .PermissionXML = CType(RoleService.Mapper.Find(.RoleID), Role).PermissionXML
                    Else
                        .PermissionXML = _userActual.PermissionXML
                    End If
            End Select

            MyBase.SaveObject()

            If PageMode = ObjectCardPageMode.Edit And Roles.SelectedItem.Text.Trim.ToUpper = "Customer - Limited Access".ToUpper Then
                UserService.UpdatePermissions(EditedUser.PermissionXML, EditedUser.RoleID, EditedUser.UserID, "Customer - Limited Access")
            End If
            If PageMode = ObjectCardPageMode.Add Then
                Dim newOptions As New BusinessLogic.Entities.UserOptions
                newOptions.ShowCompletedPjs = True
                newOptions.Tooltips = True
                ' Entity.ID is read after the base save so the options attach to the new user's
                ' ID.
                newOptions.UserID = Entity.ID
                newOptions.MyMapper.Save(newOptions)
            End If
            UpdateCurrentUser()
            ' When users edit themselves, the session IDs and the forms-authentication cookie are
            ' refreshed with the possibly changed user name.
            If .UserID = Me.CurrentUser.UserID Then
                Me.Session("_userid") = .UserID
                System.Web.HttpContext.Current.Session("_UID") = .UserID
                Dim _authCookie As New System.Web.HttpCookie("_auth", .UserName)
                System.Web.Security.FormsAuthentication.SetAuthCookie(.UserName, False)
            End If

        End With

    End Sub
    ''' <summary>
    ''' A user name is rejected if any other user already has it; in edit mode the user's own
    ''' current name is accepted. A lookup that throws ObjectNotFoundException counts as "name
    ''' free".
    ''' </summary>
    Private Sub validateUserName_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles validateUserName.ServerValidate
        Try
            Dim existingUser As User = UserService.GetUserByName(UserName.Text.Trim)
            If Not existingUser Is Nothing Then
                If PageMode = ObjectCardPageMode.Add Then
                    args.IsValid = False
                ElseIf PageMode = ObjectCardPageMode.Edit Then
                    If existingUser.UserID <> EditedUser.UserID Then
                        args.IsValid = False
                    Else
                        args.IsValid = True
                    End If
                End If

            Else
                args.IsValid = True
            End If
        Catch ex As ObjectNotFoundException
            args.IsValid = True
        End Try
    End Sub

    Private Sub CheckDisplayName_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles validateDisplayName.ServerValidate

        Try

            ' An unchanged display name is accepted without scanning the list.
            If DisplayName.Text.Trim = EditedUser.DisplayName Then
                args.IsValid = True
                Exit Sub
            End If
            Dim dt As DataTable = UserService.Mapper.GetUserList()
            ' Scans every user except the one being edited for an exact match with the trimmed
            ' input.
            For Each row As DataRow In dt.Rows
                If row("UserID") <> EditedUser.UserID Then
                    If row("DisplayName") = DisplayName.Text.Trim Then
                        args.IsValid = False
                        Exit Sub
                    End If
                End If
            Next
        Catch ex As ObjectNotFoundException
            ' no user with this name. good.
            args.IsValid = True
        End Try
        args.IsValid = True
    End Sub

    ''' <summary>
    ''' Rejects enabling a user whose customer is inactive. It checks the CustomerID EditedUser
    ''' holds at validation time, because SaveObject, which copies the CustList choice into it, runs
    ''' only after Validate.
    ''' </summary>
    Private Sub CheckEnablePossibility(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles CustomvalidatorVisibility.ServerValidate
        If EditedUser.CustomerID > 0 Then
            ' Only ever sets IsValid to False; in every other case the validator keeps its default
            ' result.
            If Convert.ToBoolean(UserStatus.SelectedValue) And Not CType(CustomerService.CustomerMapper.Find(EditedUser.CustomerID), CustomerDetails).Status Then
                args.IsValid = False
            End If
        End If
    End Sub
End Class
