Imports Solvetix.Core.Mapping
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.Licensing
Imports ZalteRex.PermissionSystem

''' <summary>
''' ProjectMembers page.
''' </summary>
Public Class ProjectMembers
	Inherits LocalizedPage


	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' Only forwards to the empty InitializeComponent, so this handler adds no setup of its own
	''' before Page_Load runs.
	''' </summary>
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Set only by Page_Load for saved projects: True when the user has only Read rights on the
	''' project. ItemDataBound then locks every checkbox and role list and hides the permissions
	''' link. It stays False for a new project.
	''' </summary>
	Dim disUsers As Boolean



    ''' <summary>
    ''' Holds the project for the current request only, because the field starts as Nothing on every
    ''' request and the getter reloads it.
    ''' </summary>
    Private _currentProject As Project = Nothing
    Public Property CurrentProject() As Project
        Get
            ' With an "id" query value the project is looked up through the mapper. Without one, a
            ' new Project is used, which the page treats as unsaved (ProjectID 0).
            If _currentProject Is Nothing Then
                If Not Request.QueryString.Item("id") Is Nothing Then
                    _currentProject = ProjectService.Mapper.Find(Request.QueryString.Item("id"))
                Else
                    _currentProject = New Project()
                End If
            End If
            Return _currentProject
        End Get
        Set(ByVal Value As Project)
            _currentProject = Value
        End Set
    End Property

    ''' <summary>
    ''' Loaded once per request from UserService. SortGridData reorders this same instance, so the
    ''' grid binds to whatever order the last sort left.
    ''' </summary>
    Private _listAllUsers As UserCollection = Nothing
    Property ListAllUsers() As UserCollection
        Get
            If _listAllUsers Is Nothing Then
                _listAllUsers = UserService.Mapper.GetUsers
            End If
            Return _listAllUsers
        End Get
        Set(ByVal Value As UserCollection)
            _listAllUsers = Value
        End Set
    End Property

    ''' <summary>
    ''' Cached per request and looked up by the role name "Customer - Limited Access". Rows for
    ''' users holding this role get a fixed, disabled role list and no permissions link.
    ''' </summary>
    Private _specificRole As Role = Nothing
    ReadOnly Property SpecificRole() As Role
        Get
            If _specificRole Is Nothing Then
                _specificRole = RoleService.SafeGetRoleByName("Customer - Limited Access")
            End If
            Return _specificRole
        End Get
    End Property

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' Rights are checked here only for existing projects. A new project (ID 0) skips this
		' check, and DoSave checks CanCreateRight instead.
		If CurrentProject.ProjectID > 0 Then
            Select Case PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject)

				Case SecurityDemandObjectResultEnum.Edit
                    disUsers = False

				Case SecurityDemandObjectResultEnum.Read
                    disUsers = True

				Case SecurityDemandObjectResultEnum.Denied
                    Response.Redirect("AccessDenied.aspx")
			End Select
		End If


		' On postback the grid is restored from ViewState, so ItemDataBound does not run again
		' here. Re-sorting rebinds through Sort_dgProjectUsers.
		If Not Page.IsPostBack Then
            ' On first load ViewState is empty, so SortAscending is True and users are listed by
            ' DisplayName A to Z.
            SortGridData(ListAllUsers, "DisplayName", SortAscending)
            dgProjectUsers.DataSource = ListAllUsers

            If CurrentProject.ProjectID = 0 Then
                If Not Request.QueryString.Item("projname") Is Nothing Then
                    ' The name comes from the query string, so it is HTML-encoded before being
                    ' placed in the label.
                    ProjName.Text = Server.HtmlEncode(Request.QueryString.Item("projname"))
                    ProjName.Visible = True
                End If
            Else
                ProjName.Text = CurrentProject.Name
                ProjName.Visible = True
            End If

            ' DoSave reads DataKeys by row index to fetch each user by name, so the key field must
            ' be set before binding.
            dgProjectUsers.DataKeyField = "UserName"
            dgProjectUsers.DataBind()
        End If
	End Sub

	''' <summary>
	''' Its Protector.MaxCustomers value decides the flag passed to RoleService.Mapper.GetRoles for
	''' every row.
	''' </summary>
	Private _fp As New FeatureProtector

	Private Sub dgProjectUsers_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgProjectUsers.ItemDataBound
		With e.Item
			' Only data rows contain the checkbox, role list and link, so header and footer rows
			' are skipped.
			If .ItemType = ListItemType.Item Or .ItemType = ListItemType.AlternatingItem Then

				Dim ddl As DropDownList = e.Item.FindControl("ddlUserRole")

				ddl.Items.Clear()

				Dim allRoles As RoleCollection

                allRoles = RoleService.Mapper.GetRoles(CType(IIf(Me._fp.Protector.MaxCustomers > 0, True, False), Boolean))

				Dim u As User = .DataItem
				' Disabled users cannot be ticked, and their name cell is struck through and given
				' the red style.
				If Not u.Enabled Then
					CType(e.Item.FindControl("cbCheckUser"), CheckBox).Enabled = False
					CType(e.Item, TableRow).Cells(1).Font.Strikeout = True
					CType(e.Item, TableRow).Cells(1).CssClass = "list-item-red-user"
				End If
				' For other users, the list gets every role except "administrator" and the
				' customer role, compared case-insensitively. The user's global role is
				' preselected. Example: a user with RoleID 5 gets all other roles listed, with
				' value "5" selected.
				If u.RoleID <> Me.SpecificRole.RoleID Then
                    For Each roleItem As Role In allRoles


                        If roleItem.Name.ToLower <> "administrator" And roleItem.Name.ToLower <> Me.SpecificRole.Name.ToLower Then

                            ddl.Items.Add(New ListItem(roleItem.Name, CType(roleItem.RoleID, String)))
                        End If

                        If roleItem.RoleID = u.RoleID Then
                            ddl.SelectedValue = CStr(u.RoleID)
                        End If
                    Next
                Else
                    ' A customer-role user sees only that one role, cannot change it, and the row
                    ' is fixed at 30 pixels high.
                    ddl.Items.Add(New ListItem(Me.SpecificRole.Name, CType(Me.SpecificRole.RoleID, String)))
                    ddl.Enabled = False
                    CType(e.Item.FindControl("hlProjPermissions"), HyperLink).Visible = False
                    e.Item.Height = New Unit(30, UnitType.Pixel)
                End If
                ' When the user is already a member, the box is ticked and the role list shows the
                ' project-specific RoleID instead of the global one, except for customer-role
                ' users.
                Dim pm As ProjectMember = CurrentProject.Members.FindByUserID(u.UserID)
                If Not pm Is Nothing Then
                    CType(e.Item.FindControl("cbCheckUser"), CheckBox).Checked = True
                    If u.RoleID <> Me.SpecificRole.RoleID Then
                        CType(e.Item.FindControl("ddlUserRole"), DropDownList).SelectedValue = pm.RoleID.ToString
                    End If

                    ' The member's Enabled flag is copied from the user, so a disabled member
                    ' never gets the green style below.
                    pm.Enabled = u.Enabled

                    ' The current user, and members that UserService says cannot be removed, keep
                    ' a locked, ticked box. Enabled ones are highlighted green.
                    If u Is Me.CurrentUser Or UserService.CannotRemoveProjectMember(pm) Then
                            CType(e.Item.FindControl("cbCheckUser"), CheckBox).Enabled = False
                            If pm.Enabled Then
                                CType(e.Item, TableRow).Cells(1).CssClass = "grid-item-green-user"
                            End If
                    End If


                End If
                ' The permissions link appears only for a ticked, non-customer user on a saved
                ' project the viewer can edit. Its URL carries the project ID and the user ID.
                If CType(e.Item.FindControl("cbCheckUser"), CheckBox).Checked And Not disUsers And CurrentProject.ProjectID <> 0 And u.RoleID <> Me.SpecificRole.RoleID Then
                    CType(e.Item.FindControl("hlProjPermissions"), HyperLink).Visible = True

                    CType(e.Item.FindControl("hlProjPermissions"), HyperLink).NavigateUrl = "EditSecurity.aspx?type=" & CType(3, Integer).ToString & "&projID=" & CurrentProject.ProjectID.ToString & "&UserID=" & u.UserID.ToString
                Else
                    ' Otherwise the link is hidden and cleared, and the row height is set to 26
                    ' points.
                    CType(e.Item.FindControl("hlProjPermissions"), HyperLink).Visible = False
                    e.Item.Height = New Unit(26, UnitType.Point)
                    CType(e.Item.FindControl("hlProjPermissions"), HyperLink).NavigateUrl = ""
                End If

                ' Read-only access overrides everything above by disabling both editable controls.
                If disUsers Then
                    CType(e.Item.FindControl("cbCheckUser"), CheckBox).Enabled = False
                    CType(e.Item.FindControl("ddlUserRole"), DropDownList).Enabled = False
                End If
            End If


        End With
    End Sub

	''' <summary>
	''' Kept in ViewState so the sort direction survives postbacks. It defaults to True.
	''' </summary>
	Property SortAscending() As Boolean
		Get
			Dim o As Object = ViewState("SortAscending")
			If o Is Nothing Then
				Return True
			Else
				Return CType(o, Boolean)
			End If
		End Get
		Set(ByVal sort As Boolean)
			ViewState("SortAscending") = sort
		End Set
	End Property


    ''' <summary>
    ''' Kept in ViewState and defaults to "DisplayName". Sort_dgProjectUsers compares each clicked
    ''' column with it.
    ''' </summary>
    Property SortField() As String
        Get
            Dim o As Object = ViewState("SortField")
            If o Is Nothing Then
                Return "DisplayName"
            Else
                Return CType(o, String)
            End If
        End Get
        Set(ByVal sort As String)
            ViewState("SortField") = sort
        End Set
    End Property

#Region "Sorting"

    ''' <summary>
    ''' The field name is mapped to a UserFields value, and 0 means there is no direct sort key.
    ''' "Check" regroups ListAllUsers, not the passed list, into members and non-members, each
    ''' sorted by DisplayName. Example: members {Bob} and others {Ann, Carl} become Bob, Ann, Carl
    ''' when ascending, and Carl, Ann, Bob when descending. Unknown names leave the order unchanged.
    ''' </summary>
    Private Sub SortGridData(ByVal list As UserCollection, ByVal fieldName As String, ByVal asc As Boolean)
        If Not list Is Nothing And list.Count > 0 Then
            Dim sortByField As UserCollection.UserFields = 0
            Select Case fieldName
                Case "DisplayName" : sortByField = UserCollection.UserFields.DisplayName
                Case "Role" : sortByField = UserCollection.UserFields.RoleName
                Case "Status" : sortByField = UserCollection.UserFields.Status
                Case "Check" : sortByField = 0
            End Select
            If sortByField <> 0 Then


                list.Sort(sortByField, asc)
            Else
                If fieldName = "Check" Then
                    Dim chkd As New UserCollection
                    Dim unchkd As New UserCollection

                    For Each listUser As User In ListAllUsers
                        If Not CurrentProject.Members.Contains(listUser) Then
                            unchkd.Add(listUser)
                        Else
                            chkd.Add(listUser)
                        End If
                    Next

                    ' The recursive calls use "DisplayName", so they sort directly and never
                    ' re-enter the "Check" branch.
                    SortGridData(chkd, "DisplayName", asc)
                    SortGridData(unchkd, "DisplayName", asc)
                    ListAllUsers.Clear()
                    If asc Then
                        ListAllUsers.AddRange(chkd)
                        ListAllUsers.AddRange(unchkd)
                    Else
                        ListAllUsers.AddRange(unchkd)
                        ListAllUsers.AddRange(chkd)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clicking the same column flips the direction, and a new column starts ascending. Example:
    ''' after DisplayName ascending, clicking DisplayName gives descending, while clicking Role
    ''' gives Role ascending.
    ''' </summary>
    Protected Sub Sort_dgProjectUsers(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgProjectUsers.SortCommand
        If e.SortExpression = Me.SortField Then
            SortAscending = Not SortAscending
        Else
            SortField = e.SortExpression
            SortAscending = True
        End If
        SortGridData(ListAllUsers, SortField, Me.SortAscending)

        Me.dgProjectUsers.DataSource = ListAllUsers
        ' The handler only rethrows, so binding errors propagate unchanged.
        Try
            Me.dgProjectUsers.DataKeyField = "UserName"
            Me.dgProjectUsers.DataBind()
        Catch exp As Exception
            Throw
        End Try

    End Sub

#End Region

    'Returns True if the page is to be left
    Private Function DoSave() As Boolean
		' Returns True only when rights allow saving and at least one ticked row has role value
		' "2". Otherwise it shows err_NoPM and returns False, so btnSave_Click keeps the page
		' open.
		Dim res As Boolean
        Me.lblErr.Text = ""

		'load all and security
        If CurrentProject.ProjectID > 0 Then
            ' DemandObjectRight is called twice, and either a Denied or a Read result sends the
            ' user to the access-denied page.
            Dim boolAccessDenied As Boolean = PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject) = SecurityDemandObjectResultEnum.Denied Or PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject) = SecurityDemandObjectResultEnum.Read
            If boolAccessDenied Then
                Response.Redirect("AccessDenied.aspx?Index=-1", True)
            End If
        Else
            'new record
            If Not PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.Project) Then
                Response.Redirect("AccessDenied.aspx?Index=-1", True)
            End If
        End If

		'check if any PM
		Dim i As Integer = 0
		' The loop stops at the first qualifying row, so i only ever reaches 0 or 1.
		For Each itm As DataGridItem In dgProjectUsers.Items
            If CType(itm.FindControl("cbCheckUser"), CheckBox).Checked And CType(itm.FindControl("ddlUserRole"), DropDownList).SelectedValue = "2" Then
                i += 1
            End If
			If i <> 0 Then
				Exit For
			End If
		Next
		If i = 0 Then
			Me.lblErr.Text = Me.RM.GetResourceString("err_NoPM")
		Else

			Dim newMembers As New ProjectMemberCollection
            ' Starts from the collection previously stored under this session key. The key is
            ' cleared now and refilled with the new members after the loop.
            Dim memList As ProjectMemberCollection = Me.Session("ProjectUsers")
            Dim pSet As New PermissionSet

            Dim idx As Integer = 0
            Me.Session("ProjectUsers") = Nothing
            For Each itm As DataGridItem In dgProjectUsers.Items
                ' DataKeys and Items share row order, so idx pairs each row with its user name.
                Dim memberUser As User = UserService.GetUserByName(CType(dgProjectUsers.DataKeys(idx), String))
                idx += 1

                ' An unticked existing member is left out of newMembers. A ticked one whose role
                ' changed gets that role's PermissionXML, replacing its previous permissions.
                Dim curMember As ProjectMember = memList.FindByUserID(memberUser.UserID)
                If Not curMember Is Nothing Then

                    If CType(itm.FindControl("cbCheckUser"), CheckBox).Checked = False Then
                    Else
                        Dim selectedValue As Object = CType(itm.FindControl("ddlUserRole"), DropDownList).SelectedValue
                        If curMember.RoleID <> selectedValue Then
                            curMember.RoleID = selectedValue
                            Dim memberRole As Role = RoleService.Mapper.Find(curMember.RoleID)
                            curMember.PermissionXML = memberRole.PermissionXML
                        End If
                        newMembers.Add(curMember)
                    End If
                Else
                    'A new member:
                    If CType(itm.FindControl("cbCheckUser"), CheckBox).Checked Then
                        ' A ticked non-member becomes a new member with the selected role ID. Its
                        ' permissions are copied from the role found by the selected item's
                        ' display text.
                        Dim pm As New ProjectMember
                        pm.UserID = memberUser.UserID
                        pm.ProjectID = CurrentProject.ProjectID

                        pm.RoleID = CInt(CType(itm.FindControl("ddlUserRole"), DropDownList).SelectedValue)
                        Dim projectRole As Role = RoleService.SafeGetRoleByName(CType(itm.FindControl("ddlUserRole"), DropDownList).SelectedItem.Text)
                        pm.PermissionXML = projectRole.PermissionXML

                        newMembers.Add(pm)

                    End If

                End If

            Next
            Me.Session("ProjectUsers") = newMembers

            If CurrentProject.ProjectID > 0 Then
                ' Only saved projects are synchronised: SyncCollection compares the project's
                ' members with newMembers through the ProjectMember mapper, and then cached items
                ' are cleaned up. For a new project the result stays only in the session.
                ProjectService.SyncCollection(CurrentProject.Members, newMembers, MapperRegistry.GetMapper(GetType(ProjectMember)))

                ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()
            End If

            res = True
        End If
        Return res
    End Function

    Protected WithEvents btnCancel As SharedControls.MyImageButton
    Protected WithEvents btnSave As SharedControls.MyImageButton
    Protected WithEvents dgProjectUsers As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' The page is left only after a successful DoSave. Otherwise it stays, showing lblErr.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
	    If DoSave() Then
			GoBack()
		End If
	End Sub

    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents ProjName As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Leaves without calling DoSave, so no membership changes are kept.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCancel.Click
		GoBack()
	End Sub
End Class
