Imports System.Web.UI

Imports Solvetix.Business

Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem

Partial Public Class EditSecurity
    Inherits ZalteRex.Common.NavigatedPage

    Private prID As Int32 = 0

    Public Enum PageMode
        Role = 1
        User = 2
        ProjectMember = 3
    End Enum

    Private CurrentSecurityMode As PageMode
    Private editedProject As Project
    Private editedSecurity As PermissionSet
    Private editedUser As User = New User()
    Private r As New Role()
    Private jsWindowMode As Boolean = False

    Private Const idxViewAllProjects As Integer = 0
    Private Const idxViewOwnProjects As Integer = 5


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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Disabled on every request before anything else reads it. DoSave tests this box's Enabled
        ' state before it takes the branch that clears the project rights and every item right.
        chbViewOwnProjs.Enabled = False


        ' An absent "projID" converts to 0, and Page_PreRender tests for that 0 in User mode. A
        ' value that is not a number fails the implicit integer conversion here, before any
        ' permission check runs.
        prID = Me.Request("projID")


        ' Each item checkbox gets a client onclick that passes its own literal control id and its
        ' item group ('Bugs', 'Reqs' or 'Tasks') to the page script. Time-entry boxes call
        ' checkTEs with only the id. Report boxes call checkOwnProject, and the assign box calls
        ' checkOwnItems.
        chbViewAllBugs.Attributes.Add("onclick", "checkOthers('chbViewAllBugs', 'Bugs')")
        chbViewAllReqs.Attributes.Add("onclick", "checkOthers('chbViewAllReqs', 'Reqs')")
        chbViewAllTasks.Attributes.Add("onclick", "checkOthers('chbViewAllTasks', 'Tasks')")
        chbViewAllTEs.Attributes.Add("onclick", "checkTEs('chbViewAllTEs')")

        chbViewOwnBugs.Attributes.Add("onclick", "checkOthers('chbViewOwnBugs', 'Bugs')")
        ' The project boxes pass 0 as the second script argument when a "projID" is in the request
        ' and 1 when it is not. The same test is repeated for each project checkbox below.
        If Not Me.Request("projID") Is Nothing Then
            chbViewOwnProjs.Attributes.Add("onclick", "checkProjects('chbViewOwnProjs',0)")
        Else
            chbViewOwnProjs.Attributes.Add("onclick", "checkProjects('chbViewOwnProjs',1)")
        End If
        chbViewOwnReqs.Attributes.Add("onclick", "checkOthers('chbViewOwnReqs', 'Reqs')")
        chbViewOwnTasks.Attributes.Add("onclick", "checkOthers('chbViewOwnTasks', 'Tasks')")
        chbViewOwnTEs.Attributes.Add("onclick", "checkTEs('chbViewOwnTEs')")

        chbEditAllBugs.Attributes.Add("onclick", "checkOthers('chbEditAllBugs', 'Bugs')")
        If Not Me.Request("projID") Is Nothing Then
            chbEditAllProjs.Attributes.Add("onclick", "checkProjects('chbEditAllProjs',0)")
        Else
            chbEditAllProjs.Attributes.Add("onclick", "checkProjects('chbEditAllProjs',1)")
        End If
        chbEditAllReqs.Attributes.Add("onclick", "checkOthers('chbEditAllReqs', 'Reqs')")
        chbEditAllTasks.Attributes.Add("onclick", "checkOthers('chbEditAllTasks', 'Tasks')")


        chbEditOwnBugs.Attributes.Add("onclick", "checkOthers('chbEditOwnBugs', 'Bugs')")
        If Not Me.Request("projID") Is Nothing Then
            chbEditOwnProjs.Attributes.Add("onclick", "checkProjects('chbEditOwnProjs',0)")
        Else
            chbEditOwnProjs.Attributes.Add("onclick", "checkProjects('chbEditOwnProjs',1)")
        End If
        chbEditOwnReqs.Attributes.Add("onclick", "checkOthers('chbEditOwnReqs', 'Reqs')")
        chbEditOwnTasks.Attributes.Add("onclick", "checkOthers('chbEditOwnTasks', 'Tasks')")

        chbDeleteAllBugs.Attributes.Add("onclick", "checkOthers('chbDeleteAllBugs', 'Bugs')")
        If Not Me.Request("projID") Is Nothing Then
            chbDeleteAllProjs.Attributes.Add("onclick", "checkProjects('chbDeleteAllProjs',0)")
        Else
            chbDeleteAllProjs.Attributes.Add("onclick", "checkProjects('chbDeleteAllProjs',1)")
        End If
        chbDeleteAllReqs.Attributes.Add("onclick", "checkOthers('chbDeleteAllReqs', 'Reqs')")
        chbDeleteAllTasks.Attributes.Add("onclick", "checkOthers('chbDeleteAllTasks', 'Tasks')")

        chbDeleteOwnBugs.Attributes.Add("onclick", "checkOthers('chbDeleteOwnBugs', 'Bugs')")
        If Not Me.Request("projID") Is Nothing Then
            chbDeleteOwnProjs.Attributes.Add("onclick", "checkProjects('chbDeleteOwnProjs',0)")
        Else
            chbDeleteOwnProjs.Attributes.Add("onclick", "checkProjects('chbDeleteOwnProjs',1)")
        End If
        chbDeleteOwnReqs.Attributes.Add("onclick", "checkOthers('chbDeleteOwnReqs', 'Reqs')")
        chbDeleteOwnTasks.Attributes.Add("onclick", "checkOthers('chbDeleteOwnTasks', 'Tasks')")

        ' The report checkboxes share one client handler that receives the calling box's id.
        chbCustRep.Attributes.Add("onclick", "checkOwnProject('chbCustRep')")
        chbProjRep.Attributes.Add("onclick", "checkOwnProject('chbProjRep')")
        chbReqRep.Attributes.Add("onclick", "checkOwnProject('chbReqRep')")
        chbResRep.Attributes.Add("onclick", "checkOwnProject('chbResRep')")
        chbSummRep.Attributes.Add("onclick", "checkOwnProject('chbSummRep')")
        chbBugRep.Attributes.Add("onclick", "checkOwnProject('chbBugRep')")

        ' The assign box's client handler is separate from the per-group handlers above.
        ' BindSecurity also locks the own-view spans for bugs, requests and tasks whenever this
        ' box comes back checked.
        chbCanAssign.Attributes.Add("onclick", "checkOwnItems('chbCanAssign')")

        ' Add-project follows the same 0/1 rule as the other project boxes. The add boxes for the
        ' other groups reuse the group handlers.
        If Not Me.Request("projID") Is Nothing Then
            chbAddProjs.Attributes.Add("onclick", "checkProjects('chbAddProjs',0)")
        Else
            chbAddProjs.Attributes.Add("onclick", "checkProjects('chbAddProjs',1)")
        End If

        chbAddBugs.Attributes.Add("onclick", "checkOthers('chbAddBugs', 'Bugs')")
        chbAddReqs.Attributes.Add("onclick", "checkOthers('chbAddReqs', 'Reqs')")
        chbAddTasks.Attributes.Add("onclick", "checkOthers('chbAddTasks', 'Tasks')")
        chbAddTEs.Attributes.Add("onclick", "checkTEs('chbAddTEs')")

        ' Nothing is loaded unless both "type" and "UserID" are present. Otherwise
        ' CurrentSecurityMode stays at its default 0, editedSecurity stays Nothing, no hint row is
        ' shown, and DoSave returns False without writing anything.
        If Not Request("type") Is Nothing And Not Request("UserID") Is Nothing Then

            ' The query string converts implicitly to the enum, so "type=2" selects User mode. A
            ' number outside 1 to 3 matches no Case below, so nothing is loaded, and a non-numeric
            ' value fails the conversion.
            CurrentSecurityMode = Request("type")
            ' All three hint rows are hidden first so that exactly the row for the chosen mode is
            ' shown, or none when the mode matches no Case.
            trHintForRole.Visible = False
            trHintForUser.Visible = False
            trHintForPM.Visible = False
            ' View-all-projects gets its client handler only outside Role mode. In Role mode that
            ' checkbox has no onclick at all.
            If CurrentSecurityMode <> PageMode.Role Then
                If Not Me.Request("projID") Is Nothing Then
                    chbViewAllProjs.Attributes.Add("onclick", "checkProjects('chbViewAllProjs',0)")
                Else
                    chbViewAllProjs.Attributes.Add("onclick", "checkProjects('chbViewAllProjs',1)")
                End If
            End If


            '---Load Security ------- 
            Dim secUserID As Int32
            ' Each mode checks the caller's rights, loads the permission set being edited into
            ' editedSecurity, and shows only that mode's info cell and title. The "UserID"
            ' parameter is a role id in Role mode and a user id in the other two modes.
            Select Case CurrentSecurityMode
                Case PageMode.Role
                    ' Role editing requires the caller to have the list right on users.
                    ' Response.Redirect ends the response, so the role is never loaded for a
                    ' denied caller.
                    If Not PermissionService.CanList(Me.CurrentUser, ObjectTypeEnum.User) Then Me.Response.Redirect("AccessDenied.aspx")
                    secUserID = Request("UserID")
                    ' The role is kept in the field r because DoSave writes the edited XML back
                    ' onto this same object and saves it.
                    r = RoleService.Mapper.Find(secUserID)
                    editedSecurity = r.PermissionSet
                    tdProjInfo.Visible = False
                    tdUserInfo.Visible = False
                    tdRoleInfo.Visible = True
                    lblRoleName.Text = r.Name
                    labelTitle.Text = "Role Default Permission Editor"
                    labelTitle.Visible = True
                    trHintForRole.Visible = True

                Case PageMode.User
                    secUserID = Request("UserID")
                    editedUser = UserService.Mapper.Find(secUserID)
                    ' The caller's object right on the edited user decides the outcome. Read keeps
                    ' the page visible but disables all four save buttons. Denied redirects away.
                    ' Any other result leaves the page fully editable.
                    Select Case PermissionService.DemandObjectRight(Me.CurrentUser, ObjectTypeEnum.User, editedUser)
                        Case SecurityDemandObjectResultEnum.Read
                            SaveBtn1.Enabled = False
                            SaveBtn2.Enabled = False
                            SaveNCloseBtn1.Enabled = False
                            SaveNCloseBtn2.Enabled = False
                        Case SecurityDemandObjectResultEnum.Denied
                            Me.Response.Redirect("AccessDenied.aspx")
                    End Select
                    ' In User mode the set edited is the one held on the user record loaded above.
                    editedSecurity = editedUser.PermissionSet
                    tdProjInfo.Visible = False
                    tdUserInfo.Visible = True
                    tdRoleInfo.Visible = False
                    lblQUserName.Text = editedUser.DisplayName
                    labelTitle.Text = "User Default Permission Editor"
                    labelTitle.Visible = True
                    trHintForUser.Visible = True


                Case PageMode.ProjectMember
                    secUserID = Request("UserID")
                    editedUser = UserService.Mapper.Find(secUserID)
                    ' The project id is read again here even though prID was already set from the
                    ' same parameter at the start of Page_Load.
                    prID = Request("projID")
                    editedProject = ProjectService.Mapper.Find(prID)
                    ' Any one of three tests grants access. The three are: the caller is one of
                    ' the project's managers, the caller may list all users, or the caller has the
                    ' edit right on the project and may also assign on it.
                    Dim bAmIProjManager As Boolean = editedProject.Managers.Contains(Me.CurrentUser)
                    Dim bIAmUserManager As Boolean = (PermissionService.DemandListRight(Me.CurrentUser, ObjectTypeEnum.User) = SecurityDemandListResultEnum.All)
                    Dim bIAmProjAdmin As Boolean = PermissionService.DemandObjectRight(Me.CurrentUser, ObjectTypeEnum.Project, editedProject) = SecurityDemandObjectResultEnum.Edit

                    ' Or and And do not short-circuit, so ProjectCanAssignRight is evaluated even
                    ' when the caller lacks the edit right on the project.
                    If bAmIProjManager Or bIAmUserManager Or (bIAmProjAdmin And PermissionService.ProjectCanAssignRight(Me.CurrentUser, editedProject)) Then
                        ' The "ProjectUsers" session entry must already hold the project's member
                        ' collection. If the key is missing, the cast yields Nothing and the
                        ' lookup on the next line fails.
                        Dim projectUsers As ProjectMemberCollection = CType(Session("ProjectUsers"), ProjectMemberCollection)
                        ' In this mode the set comes from the member's entry in the session
                        ' collection, not from the user's own stored defaults. DoSave and
                        ' ResetToDefault read the same session entry.
                        editedSecurity = CType(projectUsers.FindByUserID(editedUser.UserID), User).PermissionSet
                    Else
                        Me.Response.Redirect("AccessDenied.aspx")
                    End If
                    tdProjInfo.Visible = True
                    tdUserInfo.Visible = False
                    tdRoleInfo.Visible = False
                    lblUserName.Text = editedUser.DisplayName
                    lblProjName.Text = editedProject.Name
                    ' Project rights are cleared and locked here because DoSave replaces them with
                    ' the member role's project rights when it saves. BindSecurity then re-checks
                    ' these boxes from the set on the first request, so they show values the user
                    ' cannot change.
                    chbViewAllProjs.Checked = False
                    chbViewOwnProjs.Checked = False
                    chbEditAllProjs.Checked = False
                    chbEditOwnProjs.Checked = False
                    chbDeleteAllProjs.Checked = False
                    chbDeleteOwnProjs.Checked = False
                    chbAddProjs.Checked = False
                    chbViewAllProjs.Enabled = False
                    chbViewOwnProjs.Enabled = False
                    chbEditAllProjs.Enabled = False
                    chbEditOwnProjs.Enabled = False
                    chbDeleteAllProjs.Enabled = False
                    chbDeleteOwnProjs.Enabled = False
                    chbAddProjs.Enabled = False
                    ' Reports and the user-management box are hidden for project members.
                    ' BindSecurity also forces the user-management box off in this mode.
                    ViewReports.Visible = False
                    chbUsers.Visible = False
                    ReportsFooter.Visible = False
                    ReportsHeader.Visible = False
                    labelTitle.Text = "Project Member Default Permission Editor"
                    labelTitle.Visible = True
                    trHintForPM.Visible = True

            End Select
            ' Binding happens only on the first request and not when the base page reports a
            ' return navigation. On a postback the checkboxes keep their posted state, so binding
            ' again would discard the user's changes before the click handlers read them.
            If Not IsPostBack And Not Me.IsGoingBack Then
                BindSecurity(editedSecurity)
            End If
        End If

        ' Only the literal "true" turns on the read-only popup layout, which Page_PreRender
        ' applies. A missing parameter compares as not equal.
        If Me.Request("jsWindow") = "true" Then
            jsWindowMode = True
        End If


    End Sub

    ''' <summary>
    ''' Runs after the click handlers, so Save and Reset have already run when these visibility
    ''' rules are applied. In popup mode every checkbox is disabled and every action button is
    ''' hidden, leaving only the close link.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        If jsWindowMode Then
            ' Starts the recursive walk at the page itself, so checkboxes nested in any container
            ' are reached.
            Me.DisableCheckBoxes(Me)
            hlClose.Visible = True
            Banner1.Visible = False
            Footer1.Visible = False
            ResetBtn1.Visible = False
            ResetBtn2.Visible = False
            SaveBtn1.Visible = False
            SaveBtn2.Visible = False
            SaveNCloseBtn1.Visible = False
            SaveNCloseBtn2.Visible = False
            CancelBtn1.Visible = False
            CancelBtn2.Visible = False
        Else
            hlClose.Visible = False
        End If

        ' In Role mode, ResetToDefault would reload the very role being edited, so the reset
        ' buttons are hidden.
        If Me.CurrentSecurityMode = PageMode.Role Then
            ResetBtn1.Visible = False
            ResetBtn2.Visible = False
        End If

        ' In User mode every row is first set visible and then selectively hidden.
        ' CssStyleCollection.Add replaces an existing "display" value, so the later "none" calls
        ' decide the final state.
        If CurrentSecurityMode = PageMode.User Then
            ShowAllElements()
            ' Without a project id, the own-item rows for view, edit and delete are hidden, and
            ' the body onload script is removed. If View-all-projects is unchecked, the all-item
            ' rows, add rows and report rows are hidden too. For example, projID absent and
            ' View-all-projects unchecked leaves ViewAllTasks with display none.
            If prID = 0 Then
                ViewOwn.Visible = False
                DeleteOwn.Visible = False
                EditOwn.Visible = False
                Me.pageBody.Attributes.Remove("onload")
                If Not chbViewAllProjs.Checked Then
                    ChangeStateOfViewElements()
                    ChangeStateOfAddElements()
                    ChangeStateOfDeleteElements()
                    ChangeStateOfEditElements()
                End If

            End If

        End If
        ' The string "UserID" is compared with the number 1 through VB conversion. Role 1, which
        ' BindSecurity's error path also loads as its fallback set, always shows the
        ' user-management right checked and locked.
        If Me.CurrentSecurityMode = PageMode.Role And Me.Request("UserID") = 1 Then
            Me.chbUsers.Checked = True
            Me.chbUsers.Enabled = False
        End If

    End Sub

    Private Sub Page_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
    End Sub

    ''' <summary>
    ''' Sets display to an empty string on every row that the ChangeStateOf helpers can hide, so the
    ''' page starts from all rows shown. The outer ViewOwn, EditOwn and DeleteOwn rows are not
    ''' included here, because Page_PreRender hides them directly.
    ''' </summary>
    Private Sub ShowAllElements()

        Me.ViewCanAssign.Style.Add("display", "")

        Me.ViewAllTasks.Style.Add("display", "")
        Me.ViewOwnTasks.Style.Add("display", "")

        Me.ViewAllBugs.Style.Add("display", "")
        Me.ViewOwnBugs.Style.Add("display", "")

        Me.ViewAllReqs.Style.Add("display", "")
        Me.ViewOwnReqs.Style.Add("display", "")

        Me.ViewAllTes.Style.Add("display", "")
        Me.ViewOwnTes.Style.Add("display", "")

        Me.EditAllTasks.Style.Add("display", "")
        Me.EditOwnTasks.Style.Add("display", "")

        Me.EditAllBugs.Style.Add("display", "")
        Me.EditOwnBugs.Style.Add("display", "")

        Me.EditAllReqs.Style.Add("display", "")
        Me.EditOwnReqs.Style.Add("display", "")

        Me.DeleteAllTasks.Style.Add("display", "")
        Me.DeleteOwnTasks.Style.Add("display", "")

        Me.DeleteAllBugs.Style.Add("display", "")
        Me.DeleteOwnBugs.Style.Add("display", "")

        Me.DeleteAllReqs.Style.Add("display", "")
        Me.DeleteOwnReqs.Style.Add("display", "")

        Me.AddTasks.Style.Add("display", "")

        Me.AddBugs.Style.Add("display", "")
        Me.AddReqs.Style.Add("display", "")
        Me.AddTes.Style.Add("display", "")

        Me.ReportsHeader.Style.Add("display", "")
        Me.ViewReports.Style.Add("display", "")
        Me.ReportsFooter.Style.Add("display", "")

    End Sub

    ''' <summary>
    ''' Hides the can-assign row, every "all items" row for view, edit and delete, every add row,
    ''' and the report section. The own-item rows stay visible, so a user without view-all-projects
    ''' can still be given own-item rights.
    ''' </summary>
    Private Sub ChangeStateOfViewElements()

        Me.ViewCanAssign.Style.Add("display", "none")

        Me.ViewAllTasks.Style.Add("display", "none")
        Me.ViewAllBugs.Style.Add("display", "none")
        Me.ViewAllReqs.Style.Add("display", "none")
        Me.ViewAllTes.Style.Add("display", "none")

        Me.EditAllTasks.Style.Add("display", "none")
        Me.EditAllBugs.Style.Add("display", "none")
        Me.EditAllReqs.Style.Add("display", "none")

        Me.DeleteAllTasks.Style.Add("display", "none")
        Me.DeleteAllBugs.Style.Add("display", "none")
        Me.DeleteAllReqs.Style.Add("display", "none")

        Me.AddTasks.Style.Add("display", "none")
        Me.AddBugs.Style.Add("display", "none")
        Me.AddReqs.Style.Add("display", "none")
        Me.AddTes.Style.Add("display", "none")

        Me.ReportsHeader.Style.Add("display", "none")
        Me.ViewReports.Style.Add("display", "none")
        Me.ReportsFooter.Style.Add("display", "none")

    End Sub

    ''' <summary>
    ''' Hides only the edit-all rows for tasks, bugs and requests. Page_PreRender calls this after
    ''' ChangeStateOfViewElements, which already hides the same rows.
    ''' </summary>
    Private Sub ChangeStateOfEditElements()

        Me.EditAllTasks.Style.Add("display", "none")
        Me.EditAllBugs.Style.Add("display", "none")
        Me.EditAllReqs.Style.Add("display", "none")

    End Sub

    ''' <summary>
    ''' Hides the add rows for tasks, bugs, requests and time entries. The add-projects row is not
    ''' touched.
    ''' </summary>
    Private Sub ChangeStateOfAddElements()

        Me.AddTasks.Style.Add("display", "none")
        Me.AddBugs.Style.Add("display", "none")
        Me.AddReqs.Style.Add("display", "none")
        Me.AddTes.Style.Add("display", "none")
    End Sub

    ''' <summary>
    ''' Hides the delete-all rows for tasks, bugs and requests.
    ''' </summary>
    Private Sub ChangeStateOfDeleteElements()
        Me.DeleteAllTasks.Style.Add("display", "none")
        Me.DeleteAllBugs.Style.Add("display", "none")
        Me.DeleteAllReqs.Style.Add("display", "none")
    End Sub

#Region "BindData"

    ''' <summary>
    ''' Copies a permission set onto the checkboxes. Within each group, an Edit right is read only
    ''' when a View right holds, and a Delete right only when Edit holds, and each "All" right also
    ''' checks its "Own" box. The parameter shadows the editedSecurity field, so ResetToDefault can
    ''' bind a role's set before the field is replaced.
    ''' </summary>
    Private Sub BindSecurity(ByVal editedSecurity As PermissionSet)

        Try
            ' This is the only place that depends on the edited user's name. A user named
            ' "Administrator" in role 1 always shows user management checked and locked. Everyone
            ' else gets the box enabled and set from "ManageUsers".
            If editedUser.UserName = "Administrator" And editedUser.RoleID = 1 Then
                Me.chbUsers.Checked = True
                Me.chbUsers.Enabled = False
            Else
                Me.chbUsers.Enabled = True
                If editedSecurity.GetPermission("ManageUsers") Then
                    Me.chbUsers.Checked = True
                Else
                    Me.chbUsers.Checked = False
                End If
            End If

            ' Project members never get user management, whatever the set says. Page_Load also
            ' hides this box in that mode.
            If CurrentSecurityMode = PageMode.ProjectMember Then
                Me.chbUsers.Checked = False
                Me.chbUsers.Enabled = False
            End If

            'Load rights for Project(s)
            If CurrentSecurityMode = PageMode.User Or CurrentSecurityMode = PageMode.Role Then
                ' Project boxes are read with the hierarchy only for users and roles.
                ' Project-member project boxes are set flat at the end of this method.
                If editedSecurity.GetPermission("ViewAllProjects") Then
                    chbViewAllProjs.Checked = True
                    chbViewOwnProjs.Checked = True
                    If editedSecurity.GetPermission("EditAllProjects") Then
                        chbEditAllProjs.Checked = True
                        chbEditOwnProjs.Checked = True
                        If editedSecurity.GetPermission("DeleteAllProjects") Then
                            chbDeleteAllProjs.Checked = True
                            chbDeleteOwnProjs.Checked = True
                        Else
                            ' With view-all and edit-all but not delete-all, delete-own comes from
                            ' its own entry. For example, DeleteOwnProjects true leaves only the
                            ' delete-own box checked.
                            chbDeleteAllProjs.Checked = False
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        End If
                    Else
                        chbEditAllProjs.Checked = False
                        If editedSecurity.GetPermission("EditOwnProjects") Then
                            chbEditOwnProjs.Checked = True
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        Else
                            chbEditOwnProjs.Checked = False
                            chbDeleteOwnProjs.Checked = False
                        End If
                    End If
                Else
                    ' Without view-all, no "all" project box can stay checked, even when
                    ' EditAllProjects or DeleteAllProjects is true in the set.
                    chbViewAllProjs.Checked = False
                    chbEditAllProjs.Checked = False
                    chbDeleteAllProjs.Checked = False
                    If editedSecurity.GetPermission("ViewOwnProjects") Then
                        chbViewOwnProjs.Checked = True
                        If editedSecurity.GetPermission("EditOwnProjects") Then
                            chbEditOwnProjs.Checked = True
                            If editedSecurity.GetPermission("DeleteOwnProjects") Then
                                chbDeleteOwnProjs.Checked = True
                            Else
                                chbDeleteOwnProjs.Checked = False
                            End If
                        Else
                            chbEditOwnProjs.Checked = False
                            chbDeleteOwnProjs.Checked = False
                        End If
                    Else
                        ' With neither view-all nor view-own projects, every checkbox is cleared
                        ' and the method returns early. Task, bug, request, add, report and assign
                        ' entries are then not shown at all, and the span locks set further down
                        ' keep whatever state they had before.
                        chbViewAllBugs.Checked = False
                        chbViewAllProjs.Checked = False
                        chbViewAllReqs.Checked = False
                        chbViewAllTasks.Checked = False
                        chbViewAllTEs.Checked = False
                        chbViewOwnBugs.Checked = False
                        chbViewOwnProjs.Checked = False
                        chbViewOwnReqs.Checked = False
                        chbViewOwnTasks.Checked = False
                        chbViewOwnTEs.Checked = False

                        chbEditAllBugs.Checked = False
                        chbEditAllProjs.Checked = False
                        chbEditAllReqs.Checked = False
                        chbEditAllTasks.Checked = False
                        chbEditOwnBugs.Checked = False
                        chbEditOwnProjs.Checked = False
                        chbEditOwnReqs.Checked = False
                        chbEditOwnTasks.Checked = False

                        chbDeleteAllBugs.Checked = False
                        chbDeleteAllProjs.Checked = False
                        chbDeleteAllReqs.Checked = False
                        chbDeleteAllTasks.Checked = False
                        chbDeleteOwnBugs.Checked = False
                        chbDeleteOwnProjs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                        chbDeleteOwnTasks.Checked = False

                        chbCustRep.Checked = False
                        chbProjRep.Checked = False
                        chbReqRep.Checked = False
                        chbResRep.Checked = False
                        chbSummRep.Checked = False
                        chbBugRep.Checked = False

                        chbAddProjs.Checked = False
                        chbAddBugs.Checked = False
                        chbAddReqs.Checked = False
                        chbAddTasks.Checked = False
                        chbAddTEs.Checked = False

                        chbCanAssign.Checked = False

                        Exit Sub

                    End If
                End If
            End If
            'for Tasks
            If editedSecurity.GetPermission("CanAssign") Then
                ' A true "CanAssign" entry writes ViewAllTasks into the set itself before the task
                ' block reads it, so View-all-tasks comes up checked.
                editedSecurity.SetPermission("ViewAllTasks", True)
            End If
            ' Tasks follow the same hierarchy as projects. For example, ViewOwnTasks false with
            ' EditOwnTasks true shows all three own boxes unchecked, because Edit is read only
            ' under a View right.
            If editedSecurity.GetPermission("ViewAllTasks") Then
                chbViewAllTasks.Checked = True
                chbViewOwnTasks.Checked = True
                If editedSecurity.GetPermission("EditAllTasks") Then
                    chbEditAllTasks.Checked = True
                    chbEditOwnTasks.Checked = True
                    If editedSecurity.GetPermission("DeleteAllTasks") Then
                        chbDeleteAllTasks.Checked = True
                        chbDeleteOwnTasks.Checked = True
                    Else
                        chbDeleteAllTasks.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    End If
                Else
                    chbEditAllTasks.Checked = False
                    ' Unchecking edit-all also clears delete-all, so Delete-all-tasks can appear
                    ' only together with Edit-all-tasks.
                    chbDeleteAllTasks.Checked = False
                    If editedSecurity.GetPermission("EditOwnTasks") Then
                        chbEditOwnTasks.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    Else
                        chbEditOwnTasks.Checked = False
                        chbDeleteOwnTasks.Checked = False
                    End If
                End If
            Else
                chbViewAllTasks.Checked = False
                chbEditAllTasks.Checked = False
                chbDeleteAllTasks.Checked = False
                If editedSecurity.GetPermission("ViewOwnTasks") Then
                    chbViewOwnTasks.Checked = True
                    If editedSecurity.GetPermission("EditOwnTasks") Then
                        chbEditOwnTasks.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnTasks") Then
                            chbDeleteOwnTasks.Checked = True
                        Else
                            chbDeleteOwnTasks.Checked = False
                        End If
                    Else
                        chbEditOwnTasks.Checked = False
                        chbDeleteOwnTasks.Checked = False
                    End If
                Else
                    chbViewOwnTasks.Checked = False
                    chbEditOwnTasks.Checked = False
                    chbDeleteOwnTasks.Checked = False
                End If
            End If
            'for bugs
            If editedSecurity.GetPermission("ViewAllBugs") Then
                ' Bugs use the same View, Edit, Delete nesting as tasks, with keys ending in
                ' "Bugs".
                chbViewAllBugs.Checked = True
                chbViewOwnBugs.Checked = True
                If editedSecurity.GetPermission("EditAllBugs") Then
                    chbEditAllBugs.Checked = True
                    chbEditOwnBugs.Checked = True
                    If editedSecurity.GetPermission("DeleteAllBugs") Then
                        chbDeleteAllBugs.Checked = True
                        chbDeleteOwnBugs.Checked = True
                    Else
                        chbDeleteAllBugs.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    End If
                Else
                    chbEditAllBugs.Checked = False
                    chbDeleteAllBugs.Checked = False
                    If editedSecurity.GetPermission("EditOwnBugs") Then
                        chbEditOwnBugs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    Else
                        chbEditOwnBugs.Checked = False
                        chbDeleteOwnBugs.Checked = False
                    End If
                End If
            Else
                chbViewAllBugs.Checked = False
                chbEditAllBugs.Checked = False
                chbDeleteAllBugs.Checked = False
                If editedSecurity.GetPermission("ViewOwnBugs") Then
                    chbViewOwnBugs.Checked = True
                    If editedSecurity.GetPermission("EditOwnBugs") Then
                        chbEditOwnBugs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnBugs") Then
                            chbDeleteOwnBugs.Checked = True
                        Else
                            chbDeleteOwnBugs.Checked = False
                        End If
                    Else
                        chbEditOwnBugs.Checked = False
                        chbDeleteOwnBugs.Checked = False
                    End If
                Else
                    chbViewOwnBugs.Checked = False
                    chbEditOwnBugs.Checked = False
                    chbDeleteOwnBugs.Checked = False
                End If
            End If
            'for reqs
            If editedSecurity.GetPermission("ViewAllRequests") Then
                ' Requests use the same nesting, but the set keys end in "Requests" while the
                ' checkbox names end in "Reqs".
                chbViewAllReqs.Checked = True
                chbViewOwnReqs.Checked = True
                If editedSecurity.GetPermission("EditAllRequests") Then
                    chbEditAllReqs.Checked = True
                    chbEditOwnReqs.Checked = True
                    If editedSecurity.GetPermission("DeleteAllRequests") Then
                        chbDeleteAllReqs.Checked = True
                        chbDeleteOwnReqs.Checked = True
                    Else
                        chbDeleteAllReqs.Checked = False
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    End If
                Else
                    chbEditAllReqs.Checked = False
                    chbDeleteAllReqs.Checked = False
                    If editedSecurity.GetPermission("EditOwnRequests") Then
                        chbEditOwnReqs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    Else
                        chbEditOwnReqs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                    End If
                End If
            Else
                chbViewAllReqs.Checked = False
                chbEditAllReqs.Checked = False
                chbDeleteAllReqs.Checked = False
                If editedSecurity.GetPermission("ViewOwnRequests") Then
                    chbViewOwnReqs.Checked = True
                    If editedSecurity.GetPermission("EditOwnRequests") Then
                        chbEditOwnReqs.Checked = True
                        If editedSecurity.GetPermission("DeleteOwnRequests") Then
                            chbDeleteOwnReqs.Checked = True
                        Else
                            chbDeleteOwnReqs.Checked = False
                        End If
                    Else
                        chbEditOwnReqs.Checked = False
                        chbDeleteOwnReqs.Checked = False
                    End If
                Else
                    chbViewOwnReqs.Checked = False
                    chbEditOwnReqs.Checked = False
                    chbDeleteOwnReqs.Checked = False
                End If
            End If
            'for timeEntries
            If editedSecurity.GetPermission("ViewAllTimeEntries") Then
                ' Time entries have only view rights. View-all also checks view-own, and view-own
                ' is otherwise read from its own entry.
                chbViewAllTEs.Checked = True
                chbViewOwnTEs.Checked = True
            Else
                chbViewAllTEs.Checked = False
                If editedSecurity.GetPermission("ViewOwnTimeEntries") Then
                    chbViewOwnTEs.Checked = True
                Else
                    chbViewOwnTEs.Checked = False
                End If
            End If
            'Load rights for Add
            If editedSecurity.GetPermission("AddProjects") Then
                ' Each add right also checks the matching view-own box on screen. DoSave writes
                ' the same implication into the set, so the pair stays consistent after a save.
                chbAddProjs.Checked = True
                chbViewOwnProjs.Checked = True
            Else
                chbAddProjs.Checked = False
            End If
            If editedSecurity.GetPermission("AddTasks") Then
                chbAddTasks.Checked = True
                chbViewOwnTasks.Checked = True
            Else
                chbAddTasks.Checked = False
            End If
            If editedSecurity.GetPermission("AddBugs") Then
                chbAddBugs.Checked = True
                chbViewOwnBugs.Checked = True
            Else
                chbAddBugs.Checked = False
            End If
            If editedSecurity.GetPermission("AddRequests") Then
                chbAddReqs.Checked = True
                chbViewOwnReqs.Checked = True
            Else
                chbAddReqs.Checked = False
            End If
            If editedSecurity.GetPermission("AddTimeEntries") Then
                chbAddTEs.Checked = True
                chbViewOwnTEs.Checked = True
            Else
                chbAddTEs.Checked = False
            End If

            'Load rights for ShowReport
            If editedSecurity.GetPermission("ShowCustomerReport") Then
                ' Report rights map one to one onto their boxes, with no dependency on any other
                ' right.
                chbCustRep.Checked = True
            Else
                chbCustRep.Checked = False
            End If
            If editedSecurity.GetPermission("ShowSummaryReport") Then
                chbSummRep.Checked = True
            Else
                chbSummRep.Checked = False
            End If
            If editedSecurity.GetPermission("ShowBugReport") Then
                chbBugRep.Checked = True
            Else
                chbBugRep.Checked = False
            End If
            If editedSecurity.GetPermission("ShowRequestReport") Then
                chbReqRep.Checked = True
            Else
                chbReqRep.Checked = False
            End If
            If editedSecurity.GetPermission("ShowResourceReport") Then
                chbResRep.Checked = True
            Else
                chbResRep.Checked = False
            End If
            If editedSecurity.GetPermission("ShowProjectReport") Then
                chbProjRep.Checked = True
            Else
                chbProjRep.Checked = False
            End If

            'Load rights for Others
            If editedSecurity.GetPermission("Assign") Then
                ' The assign right checks the own-view boxes for bugs, requests and tasks. It does
                ' not uncheck them when the right is absent.
                chbCanAssign.Checked = True
                chbViewOwnBugs.Checked = True
                chbViewOwnReqs.Checked = True
                chbViewOwnTasks.Checked = True

            Else
                chbCanAssign.Checked = False
            End If

            ' The containers of those three own-view boxes are disabled whenever assign is
            ' checked, so they cannot be unchecked while assign holds.
            Me.spanViewOwnBugs.Disabled = Me.chbCanAssign.Checked
            Me.spanViewOwnReqs.Disabled = Me.chbCanAssign.Checked
            Me.spanViewOwnTasks.Disabled = Me.chbCanAssign.Checked


            ' For project members the project boxes mirror the set directly, without the
            ' hierarchy. They stay disabled from Page_Load, so they are shown for information
            ' only.
            If CurrentSecurityMode = PageMode.ProjectMember Then
                chbViewAllProjs.Checked = editedSecurity.GetPermission("ViewAllProjects")
                chbViewOwnProjs.Checked = editedSecurity.GetPermission("ViewOwnProjects")
                chbEditAllProjs.Checked = editedSecurity.GetPermission("EditAllProjects")
                chbEditOwnProjs.Checked = editedSecurity.GetPermission("EditOwnProjects")
                chbDeleteAllProjs.Checked = editedSecurity.GetPermission("DeleteAllProjects")
                chbDeleteOwnProjs.Checked = editedSecurity.GetPermission("DeleteOwnProjects")
                chbAddProjs.Checked = editedSecurity.GetPermission("AddProjects")
            End If

        Catch ex As Exception
            ' Any exception while reading the set writes this message, replaces editedSecurity
            ' with role 1's set, binds that set, and immediately saves it through DoSave. The
            ' role, user or member being edited is therefore overwritten with role 1's rights.
            Me.Response.Write("<H1>Sorry, an error ocurred during reading permission. Maybe permission settings are corrupted. Permission settings reset to administrator role settings and saved.</H1>")
            Me.editedSecurity = CType(RoleService.Mapper.Find(1), Role).PermissionSet
            BindSecurity(Me.editedSecurity)
            Me.DoSave()
        End Try
    End Sub

#End Region

#Region "Disable selected checkboxes"

    ''' <summary>
    ''' Walks the control tree depth first and disables every control whose runtime type is exactly
    ''' CheckBox. Because the type test is exact, subclasses such as RadioButton and HTML input
    ''' checkboxes are left enabled.
    ''' </summary>
    Private Sub DisableCheckBoxes(ByVal startControl As System.Web.UI.Control)
        For Each tmpControl As System.Web.UI.Control In startControl.Controls
            If tmpControl.GetType.Equals(GetType(System.Web.UI.WebControls.CheckBox)) Then
                CType(tmpControl, System.Web.UI.WebControls.CheckBox).Enabled = False
            End If
            ' Recursion descends into any control that has children, so checkboxes inside tables,
            ' panels and templates are reached too.
            If tmpControl.Controls.Count > 0 Then
                Me.DisableCheckBoxes(tmpControl)
            End If
        Next
    End Sub

#End Region

    ''' <summary>
    ''' Binds the default role's set without saving it. The local editedUser shadows the field, and
    ''' the ProjectMember case deliberately uses Me.editedUser, which Page_Load filled earlier in
    ''' the same request. The reset reaches storage only when the user saves on a later postback,
    ''' because DoSave reads the checkboxes.
    ''' </summary>
    Private Sub ResetToDefault(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Request("type") Is Nothing And Not Request("UserID") Is Nothing Then
            Dim permSet As New PermissionSet
            Dim defaultRole As New Role
            Dim editedUser As New User
            Dim projU As ProjectMemberCollection

            CurrentSecurityMode = Request("type")

            Select Case CurrentSecurityMode
                Case PageMode.Role
                    ' In Role mode the id is the role itself, which is why Page_PreRender hides
                    ' the reset buttons there.
                    defaultRole = RoleService.Mapper.Find(Convert.ToInt32(Request("UserID")))
                Case PageMode.User
                    editedUser = UserService.Mapper.Find(Convert.ToInt32(Request("UserID")))
                    ' In User mode the defaults come from the role assigned to the user.
                    defaultRole = RoleService.Mapper.Find(editedUser.RoleID)
                Case PageMode.ProjectMember
                    projU = CType(Session("ProjectUsers"), ProjectMemberCollection)
                    ' For a project member, the defaults come from the member's project role in
                    ' the session collection, not from the user's global role.
                    defaultRole = RoleService.Mapper.Find(projU.FindByUserID(Me.editedUser.UserID).RoleID)
            End Select
            permSet = defaultRole.PermissionSet
            BindSecurity(permSet)
            ' The field is replaced after binding so that code running later in this request sees
            ' the default set.
            editedSecurity = permSet
        End If
    End Sub

    ''' <summary>
    ''' Both reset buttons share this handler. The image click coordinates are not used.
    ''' </summary>
    Private Sub ResetBtn1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ResetBtn1.Click, ResetBtn2.Click
        Me.ResetToDefault(sender, New System.EventArgs)
    End Sub


#Region "Save"

    ''' <summary>
    ''' Both save buttons save and stay on the page. The result of DoSave is ignored here.
    ''' </summary>
    Private Sub SaveBtn1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SaveBtn1.Click, SaveBtn2.Click
        DoSave()
    End Sub

#End Region

    ''' <summary>
    ''' Navigation back happens only when DoSave returns True. That requires the guard in Page_Load
    ''' to have loaded a set.
    ''' </summary>
    Private Sub SaveNCloseBtn1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SaveNCloseBtn1.Click, SaveNCloseBtn2.Click
        If DoSave() Then
            GoBack()
        End If
    End Sub

    ''' <summary>
    ''' Leaves without saving. Checkbox changes made since the last save are discarded.
    ''' </summary>
    Private Sub CancelBtn1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles CancelBtn1.Click, CancelBtn2.Click
        GoBack()
    End Sub

    ''' <summary>
    ''' Writes the checkbox state into editedSecurity block by block: projects, tasks, bugs,
    ''' requests, time entries, add, reports, user management, then assign. Later blocks override
    ''' earlier writes for the same key. It then stores the set's XML on the role, user or member,
    ''' clears the cache, and rebinds. It returns True after saving. When either object is missing,
    ''' the function ends without Return, which yields False.
    ''' </summary>
    Public Function DoSave() As Boolean
        ' Both references must be set. editedUser starts as a new User, so in Role mode only
        ' editedSecurity decides.
        If Not editedUser Is Nothing And Not editedSecurity Is Nothing Then

            'Save rights for Project(s)
            If chbViewAllProjs.Checked Then

                ' View-all-projects implies view-own, and edit-all implies edit-own, in the stored
                ' set regardless of the own boxes.
                editedSecurity.SetPermission("ViewAllProjects", True)
                editedSecurity.SetPermission("ViewOwnProjects", True)
                If chbEditAllProjs.Checked Then
                    editedSecurity.SetPermission("EditAllProjects", True)
                    editedSecurity.SetPermission("EditOwnProjects", True)
                    If chbDeleteAllProjs.Checked Then
                        editedSecurity.SetPermission("DeleteAllProjects", True)
                        editedSecurity.SetPermission("DeleteOwnProjects", True)
                    Else
                        If chbDeleteOwnProjs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnProjects", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnProjects", False)
                        End If
                    End If
                Else
                    editedSecurity.SetPermission("EditAllProjects", False)
                    editedSecurity.SetPermission("DeleteAllProjects", False)
                    If chbEditOwnProjs.Checked Then
                        editedSecurity.SetPermission("EditOwnProjects", True)
                        If chbDeleteOwnProjs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnProjects", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnProjects", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnProjects", False)
                        editedSecurity.SetPermission("DeleteOwnProjects", False)
                    End If
                End If
            Else
                ' When the view-all box is disabled, as in ProjectMember mode, no project entry is
                ' written here. The project-member branch at the end supplies them from the role.
                If chbViewAllProjs.Enabled = True Then
                    editedSecurity.SetPermission("ViewAllProjects", False)
                    editedSecurity.SetPermission("EditAllProjects", False)
                    editedSecurity.SetPermission("DeleteAllProjects", False)
                    If chbViewOwnProjs.Checked Then
                        editedSecurity.SetPermission("ViewOwnProjects", True)
                        If chbEditOwnProjs.Checked Then
                            editedSecurity.SetPermission("EditOwnProjects", True)
                            If chbDeleteOwnProjs.Checked Then
                                editedSecurity.SetPermission("DeleteOwnProjects", True)
                            Else
                                editedSecurity.SetPermission("DeleteOwnProjects", False)
                            End If
                        Else
                            editedSecurity.SetPermission("EditOwnProjects", False)
                            editedSecurity.SetPermission("DeleteOwnProjects", False)
                        End If
                    Else
                        ' With view-own enabled and unchecked, every item, add, report and assign
                        ' right is cleared. The blocks that follow write each of those keys again
                        ' from their own checkboxes, so the final values still follow those boxes.
                        If chbViewOwnProjs.Enabled = True Then
                            editedSecurity.SetPermission("ViewOwnProjects", False)
                            editedSecurity.SetPermission("ViewAllTasks", False)
                            editedSecurity.SetPermission("ViewAllBugs", False)
                            editedSecurity.SetPermission("ViewAllRequests", False)
                            editedSecurity.SetPermission("ViewAllTimeEntries", False)
                            editedSecurity.SetPermission("ViewOwnTasks", False)
                            editedSecurity.SetPermission("ViewOwnBugs", False)
                            editedSecurity.SetPermission("ViewOwnRequests", False)
                            editedSecurity.SetPermission("ViewOwnTimeEntries", False)
                            editedSecurity.SetPermission("EditAllProjects", False)
                            editedSecurity.SetPermission("EditAllTasks", False)
                            editedSecurity.SetPermission("EditAllBugs", False)
                            editedSecurity.SetPermission("EditAllRequests", False)
                            editedSecurity.SetPermission("EditOwnProjects", False)
                            editedSecurity.SetPermission("EditOwnTasks", False)
                            editedSecurity.SetPermission("EditOwnBugs", False)
                            editedSecurity.SetPermission("EditOwnRequests", False)
                            editedSecurity.SetPermission("DeleteAllProjects", False)
                            editedSecurity.SetPermission("DeleteAllTasks", False)
                            editedSecurity.SetPermission("DeleteAllBugs", False)
                            editedSecurity.SetPermission("DeleteAllRequests", False)
                            editedSecurity.SetPermission("DeleteOwnProjects", False)
                            editedSecurity.SetPermission("DeleteOwnTasks", False)
                            editedSecurity.SetPermission("DeleteOwnBugs", False)
                            editedSecurity.SetPermission("DeleteOwnRequests", False)
                            editedSecurity.SetPermission("AddProjects", False)
                            editedSecurity.SetPermission("AddTasks", False)
                            editedSecurity.SetPermission("AddBugs", False)
                            editedSecurity.SetPermission("AddRequests", False)
                            editedSecurity.SetPermission("AddTimeEntries", False)
                            editedSecurity.SetPermission("ShowCustomerReport", False)
                            editedSecurity.SetPermission("ShowSummaryReport", False)
                            editedSecurity.SetPermission("ShowBugReport", False)
                            editedSecurity.SetPermission("ShowRequestReport", False)
                            editedSecurity.SetPermission("ShowResourceReport", False)
                            editedSecurity.SetPermission("ShowProjectReport", False)
                            editedSecurity.SetPermission("Assign", False)
                        End If
                    End If
                End If
            End If

            'for Tasks
            If chbViewAllTasks.Checked Then
                ' Task saving mirrors BindSecurity's nesting, so a round trip through bind and
                ' save keeps the same set.
                editedSecurity.SetPermission("ViewAllTasks", True)
                editedSecurity.SetPermission("ViewOwnTasks", True)
                If chbEditAllTasks.Checked Then
                    editedSecurity.SetPermission("EditAllTasks", True)
                    editedSecurity.SetPermission("EditOwnTasks", True)
                    If chbDeleteAllTasks.Checked Then
                        editedSecurity.SetPermission("DeleteAllTasks", True)
                        editedSecurity.SetPermission("DeleteOwnTasks", True)
                    Else
                        editedSecurity.SetPermission("DeleteAllTasks", False)
                        If chbDeleteOwnTasks.Checked Then
                            editedSecurity.SetPermission("DeleteOwnTasks", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnTasks", False)
                        End If
                    End If
                Else
                    editedSecurity.SetPermission("EditAllTasks", False)
                    editedSecurity.SetPermission("DeleteAllTasks", False)
                    If chbEditOwnTasks.Checked Then
                        editedSecurity.SetPermission("EditOwnTasks", True)
                        If chbDeleteOwnTasks.Checked Then
                            editedSecurity.SetPermission("DeleteOwnTasks", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnTasks", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnTasks", False)
                        editedSecurity.SetPermission("DeleteOwnTasks", False)
                    End If
                End If
            Else
                ' Without view-all, edit-all and delete-all are saved as False whatever their
                ' boxes show. For example, view-all unchecked and edit-all checked stores
                ' EditAllTasks False.
                editedSecurity.SetPermission("ViewAllTasks", False)
                editedSecurity.SetPermission("EditAllTasks", False)
                editedSecurity.SetPermission("DeleteAllTasks", False)
                If chbViewOwnTasks.Checked Then
                    editedSecurity.SetPermission("ViewOwnTasks", True)
                    If chbEditOwnTasks.Checked Then
                        editedSecurity.SetPermission("EditOwnTasks", True)
                        If chbDeleteOwnTasks.Checked Then
                            editedSecurity.SetPermission("DeleteOwnTasks", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnTasks", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnTasks", False)
                        editedSecurity.SetPermission("DeleteOwnTasks", False)
                    End If
                Else
                    editedSecurity.SetPermission("ViewOwnTasks", False)
                    editedSecurity.SetPermission("EditOwnTasks", False)
                    editedSecurity.SetPermission("DeleteOwnTasks", False)
                End If
            End If
            'for Bugs
            If chbViewAllBugs.Checked Then
                ' Bugs are saved with the same nesting as tasks.
                editedSecurity.SetPermission("ViewAllBugs", True)
                editedSecurity.SetPermission("ViewOwnBugs", True)
                If chbEditAllBugs.Checked Then
                    editedSecurity.SetPermission("EditAllBugs", True)
                    editedSecurity.SetPermission("EditOwnBugs", True)
                    If chbDeleteAllBugs.Checked Then
                        editedSecurity.SetPermission("DeleteAllBugs", True)
                        editedSecurity.SetPermission("DeleteOwnBugs", True)
                    Else
                        editedSecurity.SetPermission("DeleteAllBugs", False)
                        If chbDeleteOwnBugs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnBugs", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnBugs", False)
                        End If
                    End If
                Else
                    editedSecurity.SetPermission("EditAllBugs", False)
                    editedSecurity.SetPermission("DeleteAllBugs", False)
                    If chbEditOwnBugs.Checked Then
                        editedSecurity.SetPermission("EditOwnBugs", True)
                        If chbDeleteOwnBugs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnBugs", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnBugs", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnBugs", False)
                        editedSecurity.SetPermission("DeleteOwnBugs", False)
                    End If
                End If
            Else
                editedSecurity.SetPermission("ViewAllBugs", False)
                editedSecurity.SetPermission("EditAllBugs", False)
                editedSecurity.SetPermission("DeleteAllBugs", False)
                If chbViewOwnBugs.Checked Then
                    editedSecurity.SetPermission("ViewOwnBugs", True)
                    If chbEditOwnBugs.Checked Then
                        editedSecurity.SetPermission("EditOwnBugs", True)
                        If chbDeleteOwnBugs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnBugs", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnBugs", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnBugs", False)
                        editedSecurity.SetPermission("DeleteOwnBugs", False)
                    End If
                Else
                    editedSecurity.SetPermission("ViewOwnBugs", False)
                    editedSecurity.SetPermission("EditOwnBugs", False)
                    editedSecurity.SetPermission("DeleteOwnBugs", False)
                End If
            End If


            'FOR REQS
            If chbViewAllReqs.Checked Then
                ' Requests are saved with the same nesting, under keys ending in "Requests".
                editedSecurity.SetPermission("ViewAllRequests", True)
                editedSecurity.SetPermission("ViewOwnRequests", True)
                If chbEditAllReqs.Checked Then
                    editedSecurity.SetPermission("EditAllRequests", True)
                    editedSecurity.SetPermission("EditOwnRequests", True)
                    If chbDeleteAllReqs.Checked Then
                        editedSecurity.SetPermission("DeleteAllRequests", True)
                        editedSecurity.SetPermission("DeleteOwnRequests", True)
                    Else
                        editedSecurity.SetPermission("DeleteAllRequests", False)
                        If chbDeleteOwnReqs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnRequests", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnRequests", False)
                        End If
                    End If
                Else
                    editedSecurity.SetPermission("EditAllRequests", False)
                    editedSecurity.SetPermission("DeleteAllRequests", False)
                    If chbEditOwnReqs.Checked Then
                        editedSecurity.SetPermission("EditOwnRequests", True)
                        If chbDeleteOwnReqs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnRequests", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnRequests", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnRequests", False)
                        editedSecurity.SetPermission("DeleteOwnRequests", False)
                    End If
                End If
            Else
                editedSecurity.SetPermission("ViewAllRequests", False)
                editedSecurity.SetPermission("EditAllRequests", False)
                editedSecurity.SetPermission("DeleteAllRequests", False)
                If chbViewOwnReqs.Checked Then
                    editedSecurity.SetPermission("ViewOwnRequests", True)
                    If chbEditOwnReqs.Checked Then
                        editedSecurity.SetPermission("EditOwnRequests", True)
                        If chbDeleteOwnReqs.Checked Then
                            editedSecurity.SetPermission("DeleteOwnRequests", True)
                        Else
                            editedSecurity.SetPermission("DeleteOwnRequests", False)
                        End If
                    Else
                        editedSecurity.SetPermission("EditOwnRequests", False)
                        editedSecurity.SetPermission("DeleteOwnRequests", False)
                    End If
                Else
                    editedSecurity.SetPermission("ViewOwnRequests", False)
                    editedSecurity.SetPermission("EditOwnRequests", False)
                    editedSecurity.SetPermission("DeleteOwnRequests", False)
                End If
            End If

            'FOR TEs
            If chbViewAllTEs.Checked Then
                ' Time entries store only the two view rights. View-all forces view-own True.
                editedSecurity.SetPermission("ViewAllTimeEntries", True)
                editedSecurity.SetPermission("ViewOwnTimeEntries", True)
            Else
                editedSecurity.SetPermission("ViewAllTimeEntries", False)
                If chbViewOwnTEs.Checked Then
                    editedSecurity.SetPermission("ViewOwnTimeEntries", True)
                Else
                    editedSecurity.SetPermission("ViewOwnTimeEntries", False)
                End If
            End If

            'Save rights for Add
            If chbAddProjs.Checked Then
                ' An add right also forces the matching view-own right True, even if that view box
                ' was unchecked. For example, add-tasks checked with all task views unchecked
                ' stores ViewOwnTasks True.
                editedSecurity.SetPermission("AddProjects", True)
                editedSecurity.SetPermission("ViewOwnProjects", True)
            Else
                editedSecurity.SetPermission("AddProjects", False)
            End If

            If chbAddTasks.Checked Then
                editedSecurity.SetPermission("AddTasks", True)
                editedSecurity.SetPermission("ViewOwnTasks", True)
            Else
                editedSecurity.SetPermission("AddTasks", False)
            End If
            If chbAddBugs.Checked Then
                editedSecurity.SetPermission("AddBugs", True)
                editedSecurity.SetPermission("ViewOwnBugs", True)
            Else
                editedSecurity.SetPermission("AddBugs", False)
            End If
            If chbAddReqs.Checked Then
                editedSecurity.SetPermission("AddRequests", True)
                editedSecurity.SetPermission("ViewOwnRequests", True)
            Else
                editedSecurity.SetPermission("AddRequests", False)
            End If
            If chbAddTEs.Checked Then
                editedSecurity.SetPermission("AddTimeEntries", True)
                editedSecurity.SetPermission("ViewOwnTimeEntries", True)
            Else
                editedSecurity.SetPermission("AddTimeEntries", False)
            End If

            'Save rights for ShowReport        
            If chbCustRep.Checked Then
                editedSecurity.SetPermission("ShowCustomerReport", True)
            Else
                editedSecurity.SetPermission("ShowCustomerReport", False)
            End If
            If chbSummRep.Checked Then
                editedSecurity.SetPermission("ShowSummaryReport", True)
            Else
                editedSecurity.SetPermission("ShowSummaryReport", False)
            End If
            If chbBugRep.Checked Then
                editedSecurity.SetPermission("ShowBugReport", True)
            Else
                editedSecurity.SetPermission("ShowBugReport", False)
            End If
            If chbReqRep.Checked Then
                editedSecurity.SetPermission("ShowRequestReport", True)
            Else
                editedSecurity.SetPermission("ShowRequestReport", False)
            End If
            If chbResRep.Checked Then
                editedSecurity.SetPermission("ShowResourceReport", True)
            Else
                editedSecurity.SetPermission("ShowResourceReport", False)
            End If
            If chbProjRep.Checked Then
                editedSecurity.SetPermission("ShowProjectReport", True)
            Else
                editedSecurity.SetPermission("ShowProjectReport", False)
            End If
            ' A user whose role id is 1 always keeps ManageUsers in User mode. Other users, roles
            ' and members take the box's state.
            If CurrentSecurityMode = PageMode.User And editedUser.RoleID = 1 Then
                editedSecurity.SetPermission("ManageUsers", True)
            Else
                If chbUsers.Checked Then
                    editedSecurity.SetPermission("ManageUsers", True)
                Else
                    editedSecurity.SetPermission("ManageUsers", False)
                End If
            End If

            ' Assign runs last, so it overrides the earlier False writes. For example, assign
            ' checked with view-own-tasks unchecked stores ViewOwnTasks True, and it also forces
            ' ViewOwnProjects True.
            If chbCanAssign.Checked Then
                editedSecurity.SetPermission("Assign", True)
                editedSecurity.SetPermission("ViewOwnProjects", True)
                editedSecurity.SetPermission("ViewOwnTasks", True)
                editedSecurity.SetPermission("ViewOwnBugs", True)
                editedSecurity.SetPermission("ViewOwnRequests", True)
            Else
                editedSecurity.SetPermission("Assign", False)
            End If

            Select Case CurrentSecurityMode
                Case PageMode.Role
                    ' The role stores its rights as the set's XML text. The cache is cleared after
                    ' saving so that permission data read later is loaded again.
                    r.PermissionXML = editedSecurity.XmlText

                    RoleService.Mapper.Save(r)

                    ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()

                Case PageMode.User
                    ' The user record stores the edited set's XML and is saved through the user
                    ' mapper.
                    editedUser.PermissionXML = editedSecurity.XmlText

                    UserService.Mapper.Save(editedUser)

                    ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()

                Case PageMode.ProjectMember
                    ' Reads the same session collection that Page_Load used, so the member entry
                    ' must still be in the session when the user saves.
                    Dim projectUsers As ProjectMemberCollection = CType(Session("ProjectUsers"), ProjectMemberCollection)
                    Dim projectMember As ProjectMember = projectUsers.FindByUserID(Me.editedUser.UserID)
                    Dim pemberRole As Role = RoleService.Mapper.Find(projectMember.RoleID)
                    ' A member's project rights always come from the role assigned in that
                    ' project, overwriting whatever the disabled project boxes produced. For
                    ' example, a role with ViewAllProjects True stores True even though the box
                    ' shows unchecked.
                    editedSecurity.SetPermission("AddProjects", pemberRole.PermissionSet.GetPermission("AddProjects"))
                    editedSecurity.SetPermission("ViewAllProjects", pemberRole.PermissionSet.GetPermission("ViewAllProjects"))
                    editedSecurity.SetPermission("EditAllProjects", pemberRole.PermissionSet.GetPermission("EditAllProjects"))
                    editedSecurity.SetPermission("DeleteAllProjects", pemberRole.PermissionSet.GetPermission("DeleteAllProjects"))

                    editedSecurity.SetPermission("ViewOwnProjects", pemberRole.PermissionSet.GetPermission("ViewOwnProjects"))
                    editedSecurity.SetPermission("EditOwnProjects", pemberRole.PermissionSet.GetPermission("EditOwnProjects"))
                    editedSecurity.SetPermission("DeleteOwnProjects", pemberRole.PermissionSet.GetPermission("DeleteOwnProjects"))

                    projectMember.PermissionXML = editedSecurity.XmlText
                    ' A member with MemberID 0 gets only the XML updated on the member object.
                    ' Nothing is written to the store, and the cache is not cleared.
                    If Not projectMember.MemberID = 0 Then
                        Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(ProjectMember)).Save(projectMember)
                        ZalteRex.Common.Configuration.CacheProvider.CleanupCachedItems()
                    End If

            End Select

            ' Rebinding shows the normalized result, such as view-own boxes checked by an add or
            ' assign right. It also runs after the save on the error path in BindSecurity.
            BindSecurity(editedSecurity)

            Return True

        Else
        End If

    End Function

End Class
