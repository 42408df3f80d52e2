' Shows and saves one project card: an existing project chosen by the "id" query string, or a
' blank new project when that parameter is absent. Page_Load takes the edit path or the new path
' depending on ProjectID, then runs the shared preparation (customers, billing, priority, status,
' workflow history, custom fields). PreRender then applies rights-based hiding after any click
' handler has run. Members, categories, expenses, payments and saved dropdown choices are kept in
' Session under fixed keys so they survive postbacks and visits to other pages. Grid edits change
' only those Session copies, and DoSave is the one place that hands them, with the form fields, to
' ProjectService. cleanupSessionOnPageExit clears the copies on a fresh entry and whenever the
' user leaves the page.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.UI.WebControls
Imports ZalteRex.PermissionSystem
Imports ZalteRex.DataFacade
Imports System.Web.UI
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Web.Security

Public Class ProjectDetails
	Inherits ObjectCardPage

#Region "Properties"

    ''' <summary>
    ''' Assigned only in editProjectDemandPermissions: True when the user has read-only access to an
    ''' existing project, False when the user can edit it.
    ''' </summary>
    Private disUsers As Boolean

    ''' <summary>
    ''' Per-request cache behind CurrentProject; a new page instance starts each request with
    ''' Nothing, so the lookup runs at most once per request when it succeeds.
    ''' </summary>
    Private _currentProject As Project = Nothing
    ''' <summary>
    ''' Lazily loads the project. With an "id" parameter it is found through ProjectService.Mapper;
    ''' without one it is a new Project. The rest of the page treats ProjectID = 0 as "new project".
    ''' If the lookup throws, the field stays Nothing and every later read repeats the lookup.
    ''' </summary>
    Public Property CurrentProject() As Project
        Get

            If _currentProject Is Nothing Then
                If Request.QueryString("id") IsNot Nothing Then
                    Try
                        ' Convert.ToInt32 throws on a non-numeric id such as "abc"; that exception
                        ' is swallowed together with any thrown by Find.
                        _currentProject = CType(ProjectService.Mapper.Find(Convert.ToInt32(Request.QueryString("id"))), Project)
                    Catch ex As Exception
                        'if the id is wrong then nothing is set to currentproject
                    End Try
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

    ' Notice: as list always contains instances of project members, I am sure here,
    ' that the list stores the instances of project member class.
    Public Property ProjectMembers() As ProjectMemberCollection
        Get
            ' Built once per session by GetProjectMembers and reused on every postback; assigning
            ' Nothing (as cleanupSessionOnPageExit does) makes the next read rebuild it from
            ' CurrentProject.
            If Session("ProjectUsers") Is Nothing Then Session("ProjectUsers") = GetProjectMembers()
            Return DirectCast(Session("ProjectUsers"), ProjectMemberCollection)
        End Get

        Set(ByVal Value As ProjectMemberCollection)
            Session("ProjectUsers") = Value
        End Set
    End Property

    ''' <summary>
    ''' For an existing project, copies only the enabled members. For a new project, returns a
    ''' single member: the current user with role ID "2" and that role's permission XML.
    ''' </summary>
    Private Function GetProjectMembers() As ProjectMemberCollection
        Dim lpm As New ProjectMemberCollection

        If CurrentProject.ProjectID <> 0 Then
            For Each m As ProjectMember In CurrentProject.Members
                If m.Enabled Then lpm.Add(m)
            Next
        Else
            Dim lpm1 As New ProjectMember
            lpm1.UserID = CurrentUser.UserID
            lpm1.RoleID = "2"
            ' Copying the role's own XML means IsPermissionsChanged finds no difference for this
            ' member, so no asterisk or note appears for the creator.
            lpm1.PermissionXML = lpm1.Role.PermissionXML

            lpm.Add(lpm1)
        End If
        Return lpm
    End Function
#End Region '/properties

#Region "Code not related to events"

    ''' <summary>
    ''' Can only hide plRightTable, never show it, so the panel keeps its markup visibility when the
    ''' rights allow it. An existing project checks project-level assign and edit rights; a new one
    ''' checks the global rights.
    ''' </summary>
    Private Sub RightPanelVisible()
        Dim show As Boolean = False
        If CurrentProject.ProjectID <> 0 Then
            ' And (not AndAlso) evaluates both permission calls even when the first is False; the
            ' result is the same either way.
            show = PermissionService.ProjectCanAssignRight(CurrentUser, CurrentProject) And _
                PermissionService.ProjectCanEditRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject, CurrentProject)
        Else
            show = PermissionService.GlobalCanAssign(CurrentUser) And PermissionService.CanEditRight(CurrentUser, ObjectTypeEnum.Project)
        End If

        If Not show Then plRightTable.Visible = False
    End Sub

    ''' <summary>
    ''' Clears the Session state this page builds: categories, members ("ProjectUsers" through the
    ''' ProjectMembers setter), expenses and payments. The saved dropdown keys and "catID" are left
    ''' in place.
    ''' </summary>
    Private Sub cleanupSessionOnPageExit()
        Session("catArray") = Nothing
        ProjectMembers = Nothing
        Session("_expenses") = Nothing
        Session("_payments") = Nothing
    End Sub

#End Region 'not related to events

#Region "Edit Project"

    ''' <summary>
    ''' Returns False, after showing the disabled-project table, when the project has status number
    ''' 2 and the user's options hide completed projects; Page_Load then stops. Expenses and
    ''' payments are copied before that check, and only on the first request.
    ''' </summary>
    Private Function prepareProjectForEditing(ByVal postBack As Boolean) As Boolean
        If Not postBack Then
            ' New collections are created, but they hold the project's own Expense and Payment
            ' objects. DoSave later passes these Session collections back to ProjectService.
            Session("_expenses") = editProjectPrepareExpenses()
            Session("_payments") = editProjectPreparePayments()
        End If

        If CurrentProject.StatusNumber = 2 And Not CurrentUser.UserOptions.ShowCompletedPjs Then
            tblDisabledProject.Visible = True
            tblProjectDetails.Visible = False
            ' This project is completed and can not be edited, if completed projects are hidden
            Return False
        End If

        ' Attachments and permission-driven control states are applied on every request, postbacks
        ' included. The lists and field values below are filled only on the first request, because
        ' they append items.
        editProjectBindProjectAttachments()
        editProjectDemandPermissions()

        If Not postBack Then
            editProjectPrepareStatusAndCategoryLists()
            editProjectPopulateAttachments()
            editProjectPreparePageIterator()

            ' Must run before BindProject, because BindProject selects auto-assign users from the
            ' ddlBugAssignee and ddlRequestAssignee items this call adds.
            commonPopulateMemberList()
            BindProject()
        End If
        Return True
    End Function

    ''' <summary>
    ''' On the first request, reads the PageIterator stored in Session("pageit"). If that iterator
    ''' was built for projects, it is positioned on this project and the previous/next links (each
    ''' has a twin control) point to the neighbouring project IDs. Otherwise, or with no iterator,
    ''' all four links are hidden.
    ''' </summary>
    Private Sub editProjectPreparePageIterator()
        ' Preparing the PageIterator
        Dim nextPage As IteratedPage
        Dim pi As New PageIterator()

        nextPage = New IteratedPage()
        If Not IsPostBack Then
            If Session("pageit") IsNot Nothing Then
                pi = CType(Session("pageit"), PageIterator)
                If pi.PageType <> IteratedPage.PageTypeEnum.Project Then
                    hlNext.NavigateUrl = ""
                    hlNext.Visible = False
                    hlNext2.NavigateUrl = ""
                    hlNext2.Visible = False
                    hlPrev.NavigateUrl = ""
                    hlPrev.Visible = False
                    hlPrev2.NavigateUrl = ""
                    hlPrev2.Visible = False
                Else
                    ' Setting the current page
                    nextPage.ID = CurrentProject.ProjectID
                    ' Current is set from this project's ID and index, so the iterator's Next and
                    ' Prev are computed relative to this project.
                    nextPage.PageIndex = pi.GetIndexByID(nextPage.ID)
                    nextPage.PageType = IteratedPage.PageTypeEnum.Project
                    pi.Current = nextPage

                    ' Checking if we should show next and prev buttons
                    ' And populating the navigation url's
                    hlNext.Visible = True
                    hlNext2.Visible = True
                    hlPrev.Visible = True
                    hlPrev2.Visible = True
                    ' At either end of the list the link stays visible but is disabled with no
                    ' URL, unlike the non-project case where the link is hidden.
                    If Not pi.Next Is Nothing Then
                        hlNext.NavigateUrl = "ProjectDetails.aspx?id=" + pi.Next.ID.ToString()
                        hlNext2.NavigateUrl = "ProjectDetails.aspx?id=" + pi.Next.ID.ToString()
                        hlNext.Enabled = True
                        hlNext2.Enabled = True
                    Else
                        hlNext.NavigateUrl = ""
                        hlNext.Enabled = False
                        hlNext2.NavigateUrl = ""
                        hlNext2.Enabled = False
                    End If

                    If Not pi.Prev Is Nothing Then
                        hlPrev.NavigateUrl = "ProjectDetails.aspx?id=" + pi.Prev.ID.ToString()
                        hlPrev.Enabled = True
                        hlPrev2.NavigateUrl = "ProjectDetails.aspx?id=" + pi.Prev.ID.ToString()
                        hlPrev2.Enabled = True
                    Else
                        hlPrev.NavigateUrl = ""
                        hlPrev.Enabled = False
                        hlPrev2.NavigateUrl = ""
                        hlPrev2.Enabled = False
                    End If
                End If
            Else
                hlNext.NavigateUrl = ""
                hlNext.Visible = False
                hlNext2.NavigateUrl = ""
                hlNext2.Visible = False
                hlPrev.NavigateUrl = ""
                hlPrev.Visible = False
                hlPrev2.NavigateUrl = ""
                hlPrev2.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the uploader enabled and shows its disabled notice only when attachments are not
    ''' allowed.
    ''' </summary>
    Private Sub editProjectPopulateAttachments()
        Uploader.Enabled = True
        Uploader.ShowDisabledNotice = Not AttachmentsAllowed
    End Sub

    ''' <summary>
    ''' Creates an empty category list only if none exists. BindProject later replaces it through
    ''' BindCategoriesGrid with clones of the project's categories.
    ''' </summary>
    Private Sub editProjectPrepareStatusAndCategoryLists()
        ' first enter the page, session('catarray') is empty
        If Session("catArray") Is Nothing Then Session("catArray") = New CategoryCollection
    End Sub

    ''' <summary>
    ''' Edit allows editing, and the delete buttons then follow the delete right;
    ''' Own lets only the owner delete. Read leaves the page read-only
    ''' and turns Cancel into a back button. Denied redirects, and Response.Redirect with one
    ''' argument ends the response.
    ''' </summary>
    Private Sub editProjectDemandPermissions()
        Select Case PermissionService.ProjectDemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject, CurrentProject)
            Case SecurityDemandObjectResultEnum.Edit
                disUsers = False
                Description.ReadOnly = False
                Priority.Enabled = True
                Select Case PermissionService.CanDeleteRight(CurrentUser, ObjectTypeEnum.Project)
                    Case SecurityDemandListResultEnum.All

                    ' All makes no change to the delete buttons; Own keeps them enabled only for
                    ' the project owner; Denied disables both.
                    Case SecurityDemandListResultEnum.Own
                        If Not CurrentProject.IsOwner(CurrentUser.UserID) Then
                            DeleteBtn1.Enabled = False
                            DeleteBtn2.Enabled = False
                        End If
                    Case SecurityDemandListResultEnum.Denied
                        DeleteBtn1.Enabled = False
                        DeleteBtn2.Enabled = False
                End Select
            Case SecurityDemandObjectResultEnum.Read
                disUsers = True
                DeleteBtn1.Enabled = False
                DeleteBtn2.Enabled = False
                SaveBtn1.Enabled = False
                SaveBtn2.Enabled = False
                CancelBtn1.ImageUrl = "images/back.png"
                CancelBtn2.ImageUrl = CancelBtn1.ImageUrl
                SaveNCloseBtn1.Visible = False
                SaveNCloseBtn2.Visible = False
                Description.ReadOnly = True
                ProjectName.Enabled = False
                EstCompletionDate.Enabled = False
                tbPercent.Enabled = False
                Duration.Enabled = False
                ddlStatus.Enabled = False
                MembersListBtn.Enabled = False
                Priority.Enabled = False
                ddlReqCategory.Enabled = False
                ddlBugCategory.Enabled = False

                ddlBugAssignee.Enabled = False
                ddlRequestAssignee.Enabled = False
                custList.Enabled = False

            Case SecurityDemandObjectResultEnum.Denied
                Response.Redirect("AccessDenied.aspx")
                Exit Select
        End Select
    End Sub

    ''' <summary>
    ''' Fills the uploader from the project's stored attachments only when attachments are allowed;
    ''' otherwise only the disabled notice is shown.
    ''' </summary>
    Private Sub editProjectBindProjectAttachments()
        If AttachmentsAllowed Then
            Uploader.ShowDisabledNotice = False
            Uploader.Populate(CurrentProject.Attachments)
        Else
            Uploader.ShowDisabledNotice = True
        End If
    End Sub

    ''' <summary>
    ''' Shallow copy of the project's expenses into a new collection held in Session("_expenses").
    ''' </summary>
    Private Function editProjectPrepareExpenses() As ExpenseCollection
        Dim _expenses As New ExpenseCollection
        For Each expense As Expense In CurrentProject.Expenses
            _expenses.Add(expense)
        Next
        Return _expenses
    End Function

    ''' <summary>
    ''' Shallow copy of the project's payments into a new collection held in Session("_payments").
    ''' </summary>
    Private Function editProjectPreparePayments() As PaymentCollection
        Dim _payments As New PaymentCollection
        For Each payment As Payment In CurrentProject.Payments
            _payments.Add(payment)
        Next
        Return _payments
    End Function

#End Region 'Edit project

#Region "New Project"

    ' If user is going to create a new project then postback=false and goingback=false
    '                         If operation means refresh or it is a postback then postback=true and goingback=?false
    ' If user wants to go back from the bug/task/request creation page,
    '                     then postback=false and goingback=true
    Private Sub prepareNewProject(ByVal postBack As Boolean, ByVal goingBack As Boolean)

        ' Delete buttons are disabled on every request for a new project. Permissions, iterator,
        ' members, categories and attachments are set up only on the first request. The going-back
        ' check reads the page's IsGoingBack property, and when it is True the Session lists from
        ' the earlier visit are kept instead of being reset.
        newProjectPrepareControls()

        If Not postBack Then
            newProjectDemandPermissions()
            newProjectPreparePageIterator()
            commonPopulateMemberList()
            'Add all default project members to the list

            If Not IsGoingBack Then
                ' Must run before newProjectPrepareCategories, which adds rows to the
                ' Session("catArray") list created here.
                newProjectPreparePaymentsExpensesCategoriesAndStatuses()

                ' Getting all default categories
                newProjectPrepareCategories()
            End If

            newProjectPrepareAttachments()
        End If
    End Sub

    ''' <summary>
    ''' A new project has no stored attachments to load, so only the notice flag is set.
    ''' </summary>
    Private Sub newProjectPrepareAttachments()
        Uploader.ShowDisabledNotice = Not AttachmentsAllowed
    End Sub

    ''' <summary>
    ''' Replaces any previous expenses, payments and categories with empty collections so a new
    ''' project starts blank.
    ''' </summary>
    Private Sub newProjectPreparePaymentsExpensesCategoriesAndStatuses()
        Session("_expenses") = New ExpenseCollection
        Session("_payments") = New PaymentCollection

        Session("catArray") = New CategoryCollection
    End Sub

    ''' <summary>
    ''' Loads the default categories from the stored procedure "sp_GetDefaultCategories", using the
    ''' Abbreviation, Name and EstDuration columns, into the Session list, then binds the grid and
    ''' both dropdowns. CStr and CDec throw on a DBNull column value.
    ''' </summary>
    Private Sub newProjectPrepareCategories()
        ' first enter the page, session("catarray") is empty
        Dim catArray As CategoryCollection = Session("catArray")
        Dim Record As DataSet
        Dim st As StorageProxy
        st = StorageProxy.Storage
        Record = st.ExecuteCommand("sp_GetDefaultCategories")
        For Each row As DataRow In Record.Tables(0).Rows
            catArray.Add(New Category(CStr(row("Abbreviation")), CStr(row("Name")), CDec(row("EstDuration"))))
        Next
        BindCategoriesGrid(catArray)
        BindCategories(catArray)
    End Sub

    Private Sub newProjectPrepareControls()

        ' Here we disable delete buttons if this is new project,
        ' since there are nothing to delete when it's just being created.
        DeleteBtn1.Enabled = False
        DeleteBtn2.Enabled = False
    End Sub

    Private Sub newProjectDemandPermissions()
        ' Redirect ends the response, so nothing below runs for a user without create rights.
        If Not PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.Project) Then Response.Redirect("AccessDenied.aspx")
    End Sub

    Private Sub newProjectPreparePageIterator()
        ' Can't show page iterator when a project is created
        hlNext.NavigateUrl = ""
        hlNext.Visible = False
        hlNext2.NavigateUrl = ""
        hlNext2.Visible = False
        hlPrev.NavigateUrl = ""
        hlPrev.Visible = False
        hlPrev2.NavigateUrl = ""
        hlPrev2.Visible = False
    End Sub

#End Region 'New project

    ' common section
#Region "Common project management"

    ' This method compares permissionXML of role and user
    Public Function IsPermissionsChanged(ByVal PrjMember As ProjectMember) As Boolean
        ' True only when the member's permission XML differs from its role's XML as an exact
        ' string comparison. Any exception, such as a role that cannot be found, yields False.
        Try
            Dim r As Role = CType(RoleService.Mapper.Find(PrjMember.RoleID), Role)

            Return (r.PermissionXML <> PrjMember.PermissionXML)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same test as IsPermissionsChanged, but it returns a red asterisk as HTML. It returns an
    ''' empty string when the XML matches or the lookup fails.
    ''' </summary>
    Public Function GetHtmlChangeDefaultPermission(ByVal PrjMember As ProjectMember) As String
        Try
            Dim r As Role = CType(RoleService.Mapper.Find(PrjMember.RoleID), Role)
            If r.PermissionXML <> PrjMember.PermissionXML Then
                Return "&nbsp;<span style=""color:red;"">*</span>"

            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Only data rows (Item and AlternatingItem) are handled; header and footer rows have no
    ''' DataItem. Cell 1 gets the role name, plus a red asterisk when the member's permissions
    ''' differ from the role's.
    ''' </summary>
    Private Sub DisplayUserItem(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgProjectUsers.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim p As ProjectMember = CType(e.Item.DataItem, ProjectMember)
            e.Item.Cells(1).Text = p.RoleName
            If IsPermissionsChanged(p) Then
                e.Item.Cells(1).Text &= "&nbsp;<span style=""color:red;"">*</span>"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sorts and binds the member grid, and shows the permissions note if any member differs from
    ''' its role. Appends the assignee choices: "Nobody" with value 0, then enabled members with the
    ''' matching view-own permission. Items are appended, so both callers run this only on the first
    ''' request.
    ''' </summary>
    Private Sub commonPopulateMemberList()
        Dim lpm As ProjectMemberCollection = Me.ProjectMembers
        SortGridData(lpm, "Name", SortAscending)

        dgProjectUsers.DataSource = lpm
        dgProjectUsers.DataKeyField = "DisplayName"
        dgProjectUsers.DataBind()
        placeHolderPermissionsNote.Visible = False

        For Each PrjMember As ProjectMember In lpm
            If IsPermissionsChanged(PrjMember) Then
                placeHolderPermissionsNote.Visible = True
            End If
        Next

        'Here we fill the list of allowed bug assignees
        ddlBugAssignee.Items.Add(New ListItem("Nobody", 0))
        'Here we fill the list of allowed request assignees
        ddlRequestAssignee.Items.Add(New ListItem("Nobody", 0))
        ' For Each with "As User" casts each ProjectMember to User. A member must be enabled and
        ' hold "ViewOwnBugs" or "ViewOwnRequests" to appear in the bug or request list.
        For Each MbrObj As User In lpm
            If MbrObj.Enabled And MbrObj.PermissionSet.GetPermission("ViewOwnBugs") Then
                ddlBugAssignee.Items.Add(New ListItem(MbrObj.DisplayName, MbrObj.UserID))
            End If

            If MbrObj.Enabled And MbrObj.PermissionSet.GetPermission("ViewOwnRequests") Then
                ddlRequestAssignee.Items.Add(New ListItem(MbrObj.DisplayName, MbrObj.UserID))
            End If
        Next

        ' Restores a selection saved in Session before leaving the page (see
        ' StatusListsBtn_Click). The key is cleared after one use; if the saved user is no longer
        ' in the list, "Nobody" is selected instead.
        If Not Session("ddlBugAssignee.SelectedValue") Is Nothing Then
            If Not ddlBugAssignee.Items.FindByValue(CStr(Session("ddlBugAssignee.SelectedValue"))) Is Nothing Then
                ddlBugAssignee.SelectedValue = CStr(Session("ddlBugAssignee.SelectedValue"))
                Session("ddlBugAssignee.SelectedValue") = Nothing
            Else
                ddlBugAssignee.SelectedIndex = 0
                Session("ddlBugAssignee.SelectedValue") = Nothing
            End If

        End If
        If Not Session("ddlRequestAssignee.SelectedValue") Is Nothing Then
            If Not ddlRequestAssignee.Items.FindByValue(CStr(Session("ddlRequestAssignee.SelectedValue"))) Is Nothing Then
                ddlRequestAssignee.SelectedValue = CStr(Session("ddlRequestAssignee.SelectedValue"))
                Session("ddlRequestAssignee.SelectedValue") = Nothing
            Else
                ddlRequestAssignee.SelectedIndex = 0
                Session("ddlRequestAssignee.SelectedValue") = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' The workflow history control is hidden unless the user's options ask for it; BindWflHistory
    ''' then binds it only for an existing project.
    ''' </summary>
    Private Sub commonPopulateWorkflowHistory()
        If CurrentUser.UserOptions.ShowWflHistory Then
            BindWflHistory()
        Else
            wHistory.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The first item is the "{NO_CUST}" placeholder with value Int32.MinValue; DoSave turns that
    ''' value into customer ID 0. A Nothing table leaves only the placeholder.
    ''' </summary>
    Private Sub commonPrepareCustomerList(ByVal postBack As Boolean)
        ' Getting the list of customers to display
        If Not postBack Then
            Dim dtCustomer As DataTable
            dtCustomer = CustomerService.RequestList(CurrentUser)

            custList.Items.Add(New ListItem("{NO_CUST}", Int32.MinValue))

            If Not dtCustomer Is Nothing Then
                For Each dr As DataRow In dtCustomer.Rows
                    custList.Items.Add(New ListItem(CStr(dr("CompanyName")), CStr(dr("CustomerID"))))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The delete confirmation and the status list are set up only on the first request. The
    ''' uploader callbacks are assigned on every request. BindBillingInfo and BindPriority also run
    ''' every time and guard their own first-request parts.
    ''' </summary>
    Private Sub commonMiscPrepare(ByVal postBack As Boolean)

        If Not postBack Then
            ' need to specify client-side method to call when user click "Delete" button
            ' it would show confirmation box
            DeleteBtn1.Attributes.Add("onclick", "return confirm('" + RM.GetResourceString("mes7") + "')")
            DeleteBtn2.Attributes.Add("onclick", "return confirm('" + RM.GetResourceString("mes7") + "')")
        End If

        ' The uploader calls these two page methods to learn whether its parent is a saved project
        ' and which object that is.
        Uploader.GetParent = AddressOf GetPageType
        Uploader.GetAttachParent = AddressOf GetAttachParent

        ' Getting project billing info
        BindBillingInfo()
        BindPriority()

        ' here we are choosing status to display for the dropdown list
        If Not postBack Then
            Dim dtf As DataTable

            ' Status names come from the project status list, with "StatusName" as the text and
            ' "Number" as the value; Add mode preselects value 1, edit mode the project's current
            ' status number.
            dtf = ProjectService.StatusMapper.RequestStatusNamesList(Status.StatusFields.Project)
            ddlStatus.DataSource = dtf
            ddlStatus.DataTextField = "StatusName"
            ddlStatus.DataValueField = "Number"
            ddlStatus.DataBind()

            If PageMode = ObjectCardPageMode.Add Then
                ddlStatus.SelectedValue = 1
            Else
                ddlStatus.SelectedValue = CurrentProject.StatusNumber
            End If
        End If
    End Sub

#End Region ' Everything necessary for edit/add project

#Region "Events"

    ''' <summary>
    ''' Order matters. The base mapper is created first. Session is cleared only on a fresh entry
    ''' that is not a return from another page. The customer list is filled before BindProject
    ''' selects a customer in it. Then the edit or new path runs, followed by the shared
    ''' preparation. Custom fields are initialised every request but data-bound only on the first.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Create mapper for this class here. For useGui based on business entity is required Create() method.
        MyBase.Create(ProjectService.Mapper)

        ' Hidden by default; prepareProjectForEditing shows it only for a hidden completed
        ' project.
        tblDisabledProject.Visible = False
        If Not IsPostBack And Not IsGoingBack Then
            cleanupSessionOnPageExit()
        End If

        commonPrepareCustomerList(IsPostBack)

        If CurrentProject.ProjectID <> 0 Then
            ' Skips the shared preparation and custom fields when the project card has been
            ' replaced by the disabled-project table.
            If Not prepareProjectForEditing(IsPostBack) Then
                Exit Sub
            End If
        Else
            prepareNewProject(IsPostBack, IsGoingBack)
        End If

        commonMiscPrepare(IsPostBack)
        commonPopulateWorkflowHistory()

        ' setting the Custom fields object
        custFields.InitCtrl(Entity.EntityEnum.Project, CurrentProject.ProjectID)

        If Not IsPostBack Then
            custFields.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Runs after the click handlers, so the rights-based hiding here is applied last. The billing
    ''' and right-hand panels are hidden unless the user has Edit on the project.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender

        ' Hiding Distribution List Link If User Does not have permisisons to assign rights
        If CurrentProject.ProjectID > 0 Then
            ' For an existing project without Edit right, both the right-hand area and the billing
            ' settings cell are hidden; a new project keeps them. RightPanelVisible then applies
            ' its own assign/edit test.
            Select Case PermissionService.ProjectDemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject, CurrentProject)
                Case SecurityDemandObjectResultEnum.Edit

                Case Else
                    right.Visible = False
                    tdBillSettings.Visible = False
            End Select
        End If

        RightPanelVisible()

        ' To force client-side Billing Unit check over save button
        SaveNCloseBtn1.Attributes.Add("onclick", "PercentCompleteCheck_PD();")
        SaveNCloseBtn2.Attributes.Add("onclick", "PercentCompleteCheck_PD();")
        SaveBtn1.Attributes.Add("onclick", "PercentCompleteCheck_PD();")
        SaveBtn2.Attributes.Add("onclick", "PercentCompleteCheck_PD();")


        ' The add-category header, tooltip and table are hidden on every render, whatever the
        ' earlier code set.
        tdDefineHeader.Visible = False
        tdCategoryTooltip.Visible = False
        tblAddCategory.Visible = False
    End Sub

    ' this procedure is aimed to bind workflow history
    Private Sub BindWflHistory()
        ' Only an existing project has workflow history; for ProjectID 0 the control keeps
        ' whatever visibility it already had.
        If CurrentProject.ProjectID > 0 Then
            wHistory.ParentObject = CurrentProject
            wHistory.Visible = True
            wHistory.BindGrid()
        End If
    End Sub

    ''' <summary>
    ''' A new project puts the billing control in Add mode. An existing one gets Edit mode and the
    ''' project on every request. The stored amount goes into the fixed cost or hourly rate only on
    ''' the first request, based on the billing type; any other billing type leaves both amounts
    ''' untouched.
    ''' </summary>
    Protected Sub BindBillingInfo()
        If CurrentProject.ProjectID = 0 Then
            ' New project is being created
            projectBilling.ControlMode = ProjectBilling.ControlModeEnum.Add
        Else
            projectBilling.ControlMode = ProjectBilling.ControlModeEnum.Edit
            projectBilling.Project = CurrentProject

            If Not IsPostBack Then
                ' Setting amount and billing type for given project
                projectBilling.BillingType = CurrentProject.BillingType
                Select Case CurrentProject.BillingType
                    Case Project.BillingTypeEnum.ProjectFixedCost
                        projectBilling.ProjectFixedCost = CurrentProject.Amount
                    Case Project.BillingTypeEnum.ProjectHourly
                        projectBilling.ProjectHourlyRate = CurrentProject.Amount
                        Exit Select
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the project into the form on the first request: name, description, customer, dates,
    ''' percent, duration, auto-assign users and categories. The assignee lists must already be
    ''' filled by commonPopulateMemberList.
    ''' </summary>
    Private Sub BindProject()
        ' Basic info about the project
        ProjectName.Text = CurrentProject.Name
        Description.Text = CurrentProject.Description

        ' Setting the selected customer for this particular project
        If CurrentProject.CustomerID <> 0 Then
            Try
                ' Setting SelectedValue to a value not in the list throws
                ' ArgumentOutOfRangeException. It is caught, leaving the placeholder, the first
                ' item, selected.
                custList.SelectedValue = CurrentProject.CustomerID
            Catch arex As ArgumentOutOfRangeException
                'customer was removed by admin in CustomerList page or customer doesn't exist
            End Try
        End If

        ' Setting Est/Act values
        If CurrentProject.EstCompletionDate <> Nothing Then
            EstCompletionDate.Date = CurrentProject.EstCompletionDate.ToShortDateString()
        End If
        tbPercent.Text = CStr(CurrentProject.PercentCompleted)

        ' -1 marks "no estimate" and shows an empty box; otherwise "f2" gives two decimals, so 3.5
        ' becomes "3.50".
        If CurrentProject.EstDuration <> -1 Then
            Duration.Text = CurrentProject.EstDuration.ToString("f2")
        Else
            Duration.Text = ""
        End If
        ' Binding the auto-assign users lists for requests and bugs
        ' Here we choose user to display in the "Bug autoassign user" dropdonwlist
        If Not ddlBugAssignee.Items.FindByValue(CurrentProject.GetAutoAssignUserID("bugs")) Is Nothing Then
            ddlBugAssignee.SelectedValue = CurrentProject.GetAutoAssignUserID("bugs")
        Else
            Dim t As String
            ddlBugAssignee.SelectedIndex = 0
            t = CurrentProject.GetAutoAssignUserID("bugs").Trim
            If t <> "" And t <> "0" Then
                Dim u As User

                ' Int32.Parse throws for a stored ID that is not a whole number, for example
                ' "12a".
                u = CType(UserService.Mapper.Find(Int32.Parse(t)), User)
                ' The script below returns full name if first and last name are set, else returns nothing
                ' here we are selecting user instances which belong to the current project
                If Not u.Enabled Then
                    lblBlockedUsForBugs.Text = RM.GetResourceString("msgAutoAssign1") + " " + CType(UserService.Mapper.Find(CurrentProject.GetAutoAssignUserID("bugs")), User).DisplayName + ". " + RM.GetResourceString("msgAutoAssign2")
                    lblBlockedUsForBugs.Visible = True
                End If
            End If
        End If


        'Here we choose user to display in the "Request autoassign user" dropdonwlist
        If Not ddlRequestAssignee.Items.FindByValue(CurrentProject.GetAutoAssignUserID("requests")) Is Nothing Then
            ' Same rules as the bug assignee, using the "requests" entry and the "ViewOwnRequests"
            ' permission.
            ddlRequestAssignee.SelectedValue = CurrentProject.GetAutoAssignUserID("requests")
        Else
            Dim t As String
            t = CurrentProject.GetAutoAssignUserID("requests").Trim
            ddlRequestAssignee.SelectedIndex = 0
            ' The script below returns full name if first and last name are set, else returns nothing
            If t <> "" And t <> "0" Then
                Dim u As User

                u = CType(UserService.Mapper.Find(Int32.Parse(t)), User)
                ' The script below returns full name if first and last name are set, else returns nothing
                ' here we are selecting user instances which belong to the current project
                If Not u.Enabled Then
                    lblBlockedUsForReqs.Text = RM.GetResourceString("msgAutoAssign1") + " " + CType(UserService.Mapper.Find(CurrentProject.GetAutoAssignUserID("requests")), User).DisplayName + ". " + RM.GetResourceString("msgAutoAssign2")
                    lblBlockedUsForReqs.Visible = True
                End If
            End If
        End If

        ' Binding categories lists
        Dim listCategories As CategoryCollection
        ' Clones are bound so that grid edits on the Session list do not change
        ' CurrentProject.Categories; the ID is copied onto each clone explicitly.
        listCategories = New CategoryCollection()

        For Each catOld As Category In CurrentProject.Categories
            Dim cat As Category = CType(catOld.Clone(), Category)
            cat.ID = catOld.ID
            listCategories.Add(cat)
        Next

        BindCategoriesGrid(listCategories)
        BindCategories(listCategories)

        ' The dropdown values are category names, so the project's bug and request category IDs
        ' are matched to names here. With duplicate names, the last match wins.
        For Each cat As Category In listCategories
            If cat.CategoryID = CurrentProject.BugCategoryID Then
                ddlBugCategory.SelectedValue = cat.Name
            End If
            If cat.CategoryID = CurrentProject.ReqCategoryID Then
                ddlReqCategory.SelectedValue = cat.Name
            End If
        Next
    End Sub

    ''' <summary>
    ''' Saves the current selections to Session first, because Items.Clear drops them. It then
    ''' refills both dropdowns with names as text and value and reselects the saved names if they
    ''' still exist.
    ''' </summary>
    Private Sub BindCategories(ByVal cats As CategoryCollection)
        ' First, saving preference of user (what entry to select in dropdowns)
        ' Saving what hidden values are now selected so users preferences can be restored
        Session("ddlBugCategory.SelectedValue") = CStr(ddlBugCategory.SelectedValue)
        Session("ddlReqCategory.SelectedValue") = CStr(ddlReqCategory.SelectedValue)

        ddlBugCategory.Items.Clear()
        ddlReqCategory.Items.Clear()

        ' Here we add categories which will be shown in category listboxes on project details page
        For Each cat As Category In cats
            ddlBugCategory.Items.Add(New ListItem(cat.Name, cat.Name))
            ddlReqCategory.Items.Add(New ListItem(cat.Name, cat.Name))
        Next

        ' Find string value in the list, select it if found
        TryToRestoreOldCategoryValues()
    End Sub

    ''' <summary>
    ''' Sorts the list in place by Name, in the direction held in SortAscending, whatever SortField
    ''' holds. It then stores that same list as Session("catArray"). This keeps grid row indexes
    ''' equal to list positions, which the delete, update and PreRender code relies on.
    ''' </summary>
    Private Sub BindCategoriesGrid(ByVal cats As CategoryCollection)
        ' Displays the categories in the grid
        SortGridData(cats, "Name", SortAscending)

        CategoriesGrid.DataKeyField = "CategoryID"
        CategoriesGrid.DataSource = cats
        CategoriesGrid.DataBind()
        Session("catArray") = cats
    End Sub

    ''' <summary>
    ''' Drops the working category list, then returns through the base class's GoBack.
    ''' </summary>
    Private Sub ReturnToProjectList()
        ' cleanup example for the members list
        Session("catArray") = Nothing

        GoBack()
    End Sub

    ' Default notification rule is all actions and status changes in project for all assigned users
    Private Sub SaveDefaultNotification()
        Dim n As New Notification()
        n.ProjectID = CurrentProject.ProjectID
        n.ProjectMembers = False
        n.AssignedUsers = True
        n.Title = "Default rule"
        n.Actions = NotificationService.Instance.GetAllActions()
        NotificationService.Instance.AddNewNotification(n)
    End Sub

    ''' <summary>
    ''' Adds or updates the project from the page's fields, the members, categories, expenses and
    ''' payments kept in Session and the uploaded files. False when a validator fails or another
    ''' project has the name.
    ''' </summary>
    Private Function DoSave() As Boolean
        ' Validate("") runs only validators in the default (unnamed) group. The name check passes
        ' the current ProjectID, so the project may keep its own name on update.
        Validate("")
        If Not IsValid Then Return False
        If Not ProjectService.IsProjNameNotExist(ProjectName.Text.Trim, CurrentProject.ProjectID) Then
            ErrorMessage.Text = RM.GetResourceString("err19")
            Return False
        End If
        ' Stays 0 unless the billing type is fixed cost or hourly.
        Dim amount As Decimal
        If projectBilling.BillingType = Project.BillingTypeEnum.ProjectFixedCost Then amount = projectBilling.ProjectFixedCost
        If projectBilling.BillingType = Project.BillingTypeEnum.ProjectHourly Then amount = projectBilling.ProjectHourlyRate
        ' Files already attached under the same file name are skipped; for a new project the
        ' collection is built with parent ID 0.
        Dim attaches As New AttachmentCollection(CurrentProject.ProjectID, Attachment.ParentTypeEnum.Project)
        For Each uf As UploadedFile In Uploader.Files
            If attaches.GetAttachByFileName(uf.FileName) Is Nothing Then
                Dim att As New Attachment
                ' In "db" mode the file contents are read into the attachment; in any other mode
                ' only the temporary file name is kept for the service to use.
                If ZalteRex.Common.Configuration.UploadMode = "db" Then Attachment.ReadFile(uf.Contents, att) Else att.TempFileName = uf.TempFileName
                att.FileName = uf.FileName
                att.Size = uf.Size
                att.Type = uf.ContentType
                attaches.Add(att)
            End If
        Next
        ' A new project gets an auto-assign setting with nobody for bugs and requests.
        Dim autoAssign As String = If(CurrentProject.AutoAssignConfig, "<autoassign><bugs userID=""0""/><requests userID=""0""/></autoassign>")
        ' The placeholder customer's Int32.MinValue becomes 0, so "no customer" is stored as ID 0.
        Dim custId As Integer = CInt(custList.SelectedValue)
        If custId = Int32.MinValue Then custId = 0
        ' The custom-fields handler is attached only for this save. Finally detaches it whether
        ' the service call succeeds or throws, so it does not stay attached to ProjectService.
        AddHandler ProjectService.OnSaveCustomFields, AddressOf custFields.SaveFields
        Try
            If CurrentProject.ProjectID = 0 Then
                ' Argument order differs between the two calls: AddNewProject takes billing type
                ' and amount before the status, UpdateProject after the auto-assign XML. Percent
                ' is passed as CInt(Val(...)) here, so "45abc" becomes 45 and "" becomes 0, but as
                ' trimmed text on update.
                CurrentProject = ProjectService.AddNewProject(ProjectName.Text.Trim, Description.Text, EstCompletionDate.Date, Duration.Text.Trim, _
                    projectBilling.BillingType, amount, CInt(ddlStatus.SelectedValue), autoAssign, attaches, ProjectMembers, Session("catArray"), _
                    CInt(ddlBugAssignee.SelectedValue), CInt(ddlRequestAssignee.SelectedValue), Session("_expenses"), Session("_payments"), CurrentUser, _
                    CInt(Val(tbPercent.Text)), CInt(Priority.SelectedValue), ddlBugCategory.SelectedValue, ddlReqCategory.SelectedValue, False, 0, custId)
                SaveDefaultNotification()
            Else
                CurrentProject = ProjectService.UpdateProject(CurrentUser, CurrentProject.ProjectID, ProjectName.Text.Trim, Description.Text, EstCompletionDate.Date, _
                    Duration.Text.Trim, CInt(ddlStatus.SelectedValue), autoAssign, projectBilling.BillingType, amount, attaches, ProjectMembers, Session("catArray"), _
                    CInt(ddlBugAssignee.SelectedValue), CInt(ddlRequestAssignee.SelectedValue), Session("_expenses"), Session("_payments"), tbPercent.Text.Trim, _
                    CInt(Priority.SelectedValue), ddlBugCategory.SelectedValue, ddlReqCategory.SelectedValue, custId)
            End If
        Finally
            RemoveHandler ProjectService.OnSaveCustomFields, AddressOf custFields.SaveFields
        End Try
        ' Raised only after a successful add or update, with the project's ID as returned by the
        ' service.
        RaiseEvent ProjectSaved(CurrentProject.ProjectID)
        Return True
    End Function

    ''' <summary>
    ''' After a save that yields an ID, the page redirects to itself with that ID, so the form is
    ''' rebuilt from stored data. If the ID is still 0, the categories are rebound and the dropdowns
    ''' pick the names of the project's stored bug and request categories.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SaveBtn1.Click, SaveBtn2.Click

        If DoSave() Then
            If CurrentProject.ProjectID > 0 Then
                ReloadPage(String.Format("?id={0}", CurrentProject.ProjectID))
                Response.Redirect("ProjectDetails.aspx?id=" & CurrentProject.ProjectID.ToString)
            Else
                BindCategoriesGrid(CType(Session("CatArray"), CategoryCollection))
                BindCategories(CType(Session("CatArray"), CategoryCollection))
                ddlBugCategory.SelectedValue = CType(CategoryService.Mapper.Find(CurrentProject.BugCategoryID), Category).Name
                ddlReqCategory.SelectedValue = CType(CategoryService.Mapper.Find(CurrentProject.ReqCategoryID), Category).Name
            End If
        End If
    End Sub

    ''' <summary>
    ''' Session is cleared only when the save succeeds; otherwise the page stays with its validation
    ''' messages.
    ''' </summary>
    Private Sub SaveNCloseBtn_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles SaveNCloseBtn1.Click, SaveNCloseBtn2.Click
        If DoSave Then
            cleanupSessionOnPageExit()
            ReturnToProjectList()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the temporary upload files. In "folder" mode, for an existing project, it also
    ''' records each uploaded file as a project attachment before leaving. Session is then cleared
    ''' and the user is sent back.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles CancelBtn1.Click, CancelBtn2.Click
        Dim attProject As Attachment
        Dim l As New AttachmentCollection(0, Attachment.ParentTypeEnum.Project)

        ' removing attachments
        For Each uf As UploadedFile In Uploader.Files
            If (uf.TempFileName <> "") Then uf.RemoveTemporaryFile(uf.TempFileName)
        Next

        If (Configuration.UploadMode = "folder") Then
            If CurrentProject.ProjectID > 0 Then
                For Each uf As UploadedFile In Uploader.Files
                    ' The list starts empty and grows, so only the first file of each name is
                    ' recorded.
                    If l.GetAttachByFileName(uf.FileName) Is Nothing Then
                        attProject = New Attachment
                        With attProject
                            .FileName = uf.FileName
                            .ParentID = CurrentProject.ProjectID
                            .ParType = Attachment.ParentTypeEnum.Project
                            .Size = uf.Size
                            .Type = uf.ContentType
                        End With
                        l.Add(attProject)
                    End If
                Next
                AttachmentService.SaveAttachments(l, CurrentProject, CurrentUser)
            End If
        End If

        cleanupSessionOnPageExit()
        ReturnToProjectList()
    End Sub

    ''' <summary>
    ''' Rights are checked twice: the object right must not be Denied, then CanDeleteProject must
    ''' pass. Redirect with True ends the response at once. Task attachments and project attachments
    ''' are removed before the project itself.
    ''' </summary>
    Private Sub DeleteBtn1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles DeleteBtn1.Click, DeleteBtn2.Click
        Dim t As Task
        Dim arrStr() As String

        If PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject) = SecurityDemandObjectResultEnum.Denied Then
            Response.Redirect("AccessDenied.aspx", True)
        End If

        If Not CanDeleteProject() Then
            Response.Redirect("AccessDenied.aspx", True)
        End If

        'Removing all previously created attachments
        For Each t In CurrentProject.Tasks
            If t.Attachments IsNot Nothing Then AttachmentService.DeleteAttachments(t.TaskID, Attachment.ParentTypeEnum.Task, CurrentUser)
        Next

        ' Removing all attachments to the project being deleted
        If CurrentProject.Attachments IsNot Nothing Then AttachmentService.DeleteAttachments(CurrentProject.ProjectID, Attachment.ParentTypeEnum.Project, CurrentUser)

        ProjectService.RemoveProject(CurrentProject.ProjectID, CurrentUser)

        ReDim arrStr(0)
        ' CurrentProject is still the in-memory object after removal, so its ID builds the
        ' "id=<n>" argument that identifies this page in the navigation history.
        arrStr(0) = "id=" & CurrentProject.ProjectID
        Me.RemovePageFromHistory(Page.Request.Url.AbsolutePath, arrStr)

        cleanupSessionOnPageExit()
        ReturnToProjectList()
    End Sub

    ''' <summary>
    ''' Saves the form fields and dropdown choices into Session before redirecting to the status
    ''' manager for this project. commonPopulateMemberList later reads back and clears the two
    ''' assignee keys.
    ''' </summary>
    Private Sub StatusListsBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' such field as project name, completion date etc. need to be persistent against page postback

        ' goes to status manager

        'Save text box fields into session

        Session("ProjectName") = ProjectName.Text
        ' Reading a TextBox's Text does not normally throw; any exception here is ignored and the
        ' duration is simply not saved.
        Try
            Session("Duration") = Duration.Text
        Catch ex As Exception
            ' Empty or nothing was entered
        End Try
        Session("CompletionDate") = EstCompletionDate.Date
        Session("PercentCompleted") = tbPercent.Text
        Session("Description") = Me.Description.Text
        Session("ddlStatus") = ddlStatus.SelectedIndex
        Session("ddlBugAssignee.SelectedValue") = ddlBugAssignee.SelectedValue
        Session("ddlRequestAssignee.SelectedValue") = ddlRequestAssignee.SelectedValue
        Session("ddlBugCategory.SelectedValue") = ddlBugCategory.SelectedValue
        Session("ddlReqCategory.SelectedValue") = ddlReqCategory.SelectedValue
        Session("Priority.SelectedValue") = Priority.SelectedValue

        Response.Redirect("StatusManager.aspx?id=" & CurrentProject.ProjectID)
    End Sub

    ''' <summary>
    ''' Requires the create right. It makes sure a category list exists in Session and advances the
    ''' "catID" counter (0 on the first click, then 1, 2 and so on), then rebinds the grid and
    ''' dropdowns.
    ''' </summary>
    Private Sub AddButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles AddButton.Click

        If Not PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.Project) Then
            Response.Redirect("AccessDenied.aspx?Index=-1", True)
        End If

        Dim al As CategoryCollection
        Dim iCatID As Int32

        al = CType(Session("catArray"), CategoryCollection)

        If al Is Nothing Then al = New CategoryCollection()

        ' First time in, catID would be Nothing, so we set it to 0
        If Not Session("catID") Is Nothing Then
            iCatID = Convert.ToInt32(Session("catID")) + 1
        Else
            iCatID = 0
        End If

        Session("catID") = iCatID
        Session("catArray") = al

        ' update the grid for the user
        BindCategoriesGrid(al)
        BindCategories(al)
    End Sub

#End Region 'Events

    ''' <summary>
    ''' Saves a storage item holding this project's ID under a name built from the DropDownList
    ''' type, the control ID "ddlProjects" and the target page. The storage is persisted under
    ''' "taskNav2" plus the user's ID before the redirect.
    ''' </summary>
    Private Sub btnTaskList_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim si As StorageItem

        si = New StorageItem()
        si.Value = CurrentProject.ProjectID
        si.Name = GetType(DropDownList).ToString + "~ddlProjects~ASP.TaskNav2_aspx"
        Storage.AddItem(si)
        Storage.SaveSpecial("taskNav2" & CurrentUser.ID)

        Response.Redirect("TaskNav2.aspx")
    End Sub

    ''' <summary>
    ''' Same pattern as the task list button, with control ID "ddlProject", the bug list page and
    ''' key "BugList" plus the user's ID.
    ''' </summary>
    Private Sub btnBugList_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim si As StorageItem

        si = New StorageItem()
        si.Value = CurrentProject.ProjectID
        si.Name = GetType(DropDownList).ToString + "~ddlProject~ASP.BugList_aspx"
        Storage.AddItem(si)
        Storage.SaveSpecial("BugList" & CurrentUser.ID)
        Response.Redirect("BugList.aspx")

    End Sub

    ''' <summary>
    ''' Same pattern again for the request list, saved under "RequestList" plus the user's ID.
    ''' </summary>
    Private Sub btnReqList_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim si As StorageItem

        si = New StorageItem()
        si.Value = CurrentProject.ProjectID
        si.Name = GetType(DropDownList).ToString + "~ddlProject~ASP.RequestList_aspx"
        Storage.AddItem(si)
        Storage.SaveSpecial("RequestList" & CurrentUser.ID)
        Response.Redirect("RequestList.aspx")
    End Sub

    ''' <summary>
    ''' Saves first, so a new project has an ID before its members are managed on the other page; a
    ''' failed save keeps the user here.
    ''' </summary>
    Private Sub MembersListBtn_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles MembersListBtn.Click


        If DoSave() Then
            ReloadPage(String.Format("?id={0}", CurrentProject.ProjectID))
            Response.Redirect("ProjectMembers.aspx?id=" & CurrentProject.ProjectID)
        End If
    End Sub

    ''' <summary>
    ''' Saves first so the notification list opens for a stored project ID.
    ''' </summary>
    Private Sub ButtonManageNotifications_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles buttonManageNotifications.Click

        If DoSave() Then
            ReloadPage(String.Format("?id={0}", CurrentProject.ProjectID))
            Response.Redirect("NotificationList.aspx?id=" & CurrentProject.ProjectID)
        End If
    End Sub

    ' Categories grid and related methods

#Region "Categories Grid Item Management"
    ''' <summary>
    ''' The clicked row's key is its CategoryID. An entry is removed only when both its CategoryID
    ''' and its position equal the clicked row's. If the re-sort by Name puts the entry at a
    ''' different position, nothing is removed.
    ''' </summary>
    Protected Sub CategoriesGrid_OnDelete(ByVal sender As Object, ByVal e As DataGridCommandEventArgs) Handles CategoriesGrid.DeleteCommand
        Dim catid As Integer = Convert.ToInt32(CategoriesGrid.DataKeys(e.Item.ItemIndex))
        Dim cl As CategoryCollection
        cl = CType(Session("catArray"), CategoryCollection)

        SortGridData(cl, "Name", SortAscending)

        Dim i As Integer

        For i = 0 To cl.Count - 1
            If DirectCast(cl(i), Category).CategoryID = catid And i = e.Item.ItemIndex Then
                cl.RemoveAt(i)
                Exit For
            End If
        Next

        BindCategoriesGrid(cl)
        BindCategories(cl)
    End Sub

    ''' <summary>
    ''' Leaves edit mode and rebinds from the unchanged Session list, discarding the typed values.
    ''' </summary>
    Protected Sub CategoriesGrid_OnCancel(ByVal sender As Object, ByVal e As DataGridCommandEventArgs) Handles CategoriesGrid.CancelCommand
        CategoriesGrid.EditItemIndex = -1
        BindCategoriesGrid(CType(Session("catArray"), CategoryCollection))
        BindCategories(CType(Session("catArray"), CategoryCollection))
    End Sub

    ''' <summary>
    ''' Checks the edited row in this order: name and abbreviation alphanumeric after cleaning,
    ''' duration a number, neither blank, duration not negative, no clash with another row. Only
    ''' then does it change the Category object in the Session list. Every failure sets
    ''' CategoryErrorMessage and leaves the row in edit mode.
    ''' </summary>
    Protected Sub CategoriesGrid_OnUpdate(ByVal sender As Object, ByVal e As DataGridCommandEventArgs) Handles CategoriesGrid.UpdateCommand
        Dim validated As Boolean = True

        If Not Tools.IsAlphaNumeric(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("EditName"), TextBox).Text)) Then
            CategoryErrorMessage.Text = RM.GetResourceString("err28")
            Return
        End If

        If Not Tools.IsAlphaNumeric(TTSecurity.CleanStringRegex(CType(e.Item.FindControl("EditAbbreviation"), TextBox).Text)) Then
            CategoryErrorMessage.Text = RM.GetResourceString("err29")
            Return
        End If

        Dim cl As CategoryCollection = CType(Session("catArray"), CategoryCollection)
        Dim name As String = TTSecurity.CleanStringRegex(CType(e.Item.FindControl("EditName"), TextBox).Text)
        Dim abbrev As String = TTSecurity.CleanStringRegex(CType(e.Item.FindControl("EditAbbreviation"), TextBox).Text)
        Dim estDuration As Decimal
        Dim catID As Integer = CInt(CType(cl(e.Item.ItemIndex), Category).ID)

        If Not Decimal.TryParse(CType(e.Item.FindControl("EditDuration"), TextBox).Text, estDuration) Then
            CategoryErrorMessage.Text = RM.GetResourceString("err27")
            CategoryErrorMessage.Visible = True
            Return
        End If


        If name.Trim() = "" Then CategoryErrorMessage.Text = RM.GetResourceString("err2") : Return
        If abbrev.Trim() = "" Then CategoryErrorMessage.Text = RM.GetResourceString("err3") : Return
        ' The negative-duration message is borrowed from RangeValidator2; for example "-1" parses
        ' but is rejected here.
        If estDuration < 0 Then CategoryErrorMessage.Text = RangeValidator2.ErrorMessage : Return
        ' Checking for duplicate names

        SortGridData(cl, "Name", SortAscending)
        Dim j As Integer
        If Not cl Is Nothing Then
            Dim s As String = CType(e.Item.FindControl("EditAbbreviation"), TextBox).Text
            For j = 0 To cl.Count - 1
                Dim c1 As Category = CType(cl(j), Category)

                ' An abbreviation clash stops the loop at once. A name clash keeps looping, so a
                ' later abbreviation clash can replace its message.
                If c1.Abbreviation = abbrev And CategoriesGrid.EditItemIndex <> j Then
                    CategoryErrorMessage.Text = RM.GetResourceString("err5")
                    validated = False
                    Exit For
                ElseIf c1.Name = name And CategoriesGrid.EditItemIndex <> j Then
                    CategoryErrorMessage.Text = RM.GetResourceString("err16")
                    validated = False
                End If
            Next
        End If
        If validated Then
            ' Validation successful
            Dim c As Category = CType(cl(e.Item.ItemIndex), Category)
            c.Name = name
            c.Abbreviation = abbrev
            c.EstDuration = estDuration
            CategoriesGrid.EditItemIndex = -1
            BindCategoriesGrid(cl)
            BindCategories(cl)
            Session("_oldeditingcategory") = Nothing
        Else
            BindCategoriesGrid(CType(Session("catArray"), CategoryCollection))
            BindCategories(CType(Session("catArray"), CategoryCollection))
        End If
    End Sub

    ' Launches when edit link is clicked on Categories grid
    Protected Sub CateoriesGrid_OnEdit(ByVal sender As Object, ByVal e As DataGridCommandEventArgs) Handles CategoriesGrid.EditCommand
        ' The dropdown and priority selections are saved before rebinding so they can be restored
        ' after the rows are rebuilt.
        CategoriesGrid.EditItemIndex = e.Item.ItemIndex

        Session("ddlBugCategory.SelectedValue") = ddlBugCategory.SelectedValue
        Session("ddlReqCategory.SelectedValue") = ddlReqCategory.SelectedValue
        Session("Priority.SelectedValue") = Priority.SelectedValue

        BindCategoriesGrid(CType(Session("catArray"), CategoryCollection))
        BindCategories(CType(Session("catArray"), CategoryCollection))

        TryToRestoreOldCategoryValues()
    End Sub

    ''' <summary>
    ''' Reselects the names saved in Session when they still exist in the refilled lists. Otherwise
    ''' the list's default selection stays, which after a refill is the first item.
    ''' </summary>
    Private Sub TryToRestoreOldCategoryValues()
        ' Restores previously selected values (if they exist in dropdown)
        Dim ddlb As String, ddlr As String
        ddlb = CStr(Session("ddlBugCategory.SelectedValue"))
        Dim li As ListItem
        For Each li In ddlBugCategory.Items
            If li.Value = ddlb Then
                ddlBugCategory.SelectedValue = li.Value
                Exit For
            End If
        Next

        ddlr = CStr(Session("ddlReqCategory.SelectedValue"))
        For Each li In ddlReqCategory.Items
            If li.Value = ddlr Then
                ddlReqCategory.SelectedValue = li.Value
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The SortField setter flips SortAscending when the same column is clicked twice.
    ''' BindCategoriesGrid always sorts by Name, so only the direction changes.
    ''' </summary>
    Private Sub CategoriesGrid_Sort(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles CategoriesGrid.SortCommand
        SortField = e.SortExpression
        BindCategoriesGrid(CType(Session("catArray"), CategoryCollection))
    End Sub

    ' Makes sure project has at least one category
    Private Sub ValidateCategories(ByVal [source] As Object, ByVal e As ServerValidateEventArgs)
        Dim cl As CategoryCollection
        cl = CType(Session("catArray"), CategoryCollection)

        If Not cl Is Nothing Then
            If cl.Count > 0 Then
                e.IsValid = True
            Else
                e.IsValid = False
            End If
        Else
            e.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' Returning without setting IsValid on a missing list leaves the validator's default, which is
    ''' valid. The list is sorted in place by abbreviation. The value is invalid when Abbrev.Text
    ''' equals any abbreviation, or when two neighbours are equal: "dev","dev","qa" fails at index
    ''' 1.
    ''' </summary>
    Private Sub AbbrevCustomValidator_ServerValidate(ByVal [source] As Object, ByVal args As ServerValidateEventArgs) Handles AbbrevCustomValidator.ServerValidate
        Dim cl As CategoryCollection
        cl = CType(Session("catArray"), CategoryCollection)

        If cl Is Nothing Then Return

        If cl.Count = 0 Then
            args.IsValid = True
            Return
        Else
            ' fix #2106
            cl.Sort(CategoryCollection.CategoryFields.Abbreviation, True)
            Dim i As Integer
            For i = 0 To cl.Count - 1
                If CType(cl(i), Category).Abbreviation = Abbrev.Text Then
                    args.IsValid = False
                    Exit Sub
                ElseIf (i <> 0 AndAlso CType(cl(i), Category).Abbreviation = CType(cl(i - 1), Category).Abbreviation) Then
                    args.IsValid = False
                    Exit Sub
                End If

            Next
        End If

        args.IsValid = True
    End Sub

    ' fix #2106
    Private Sub NameCustomValidator_ServerValidate(ByVal [source] As Object, ByVal args As ServerValidateEventArgs) Handles NameCustomvalidator.ServerValidate
        Dim cl As CategoryCollection
        cl = CType(Session("catArray"), CategoryCollection)

        If cl Is Nothing Then Return

        If cl.Count = 0 Then
            args.IsValid = True
            Return
        Else
            cl.Sort(CategoryCollection.CategoryFields.Name, True)
            Dim i As Integer
            For i = 0 To cl.Count - 1
                If CType(cl(i), Category).Name = CategoryName.Text Then
                    args.IsValid = False
                    Exit Sub
                ElseIf (i <> 0 AndAlso CType(cl(i), Category).Name = CType(cl(i - 1), Category).Name) Then
                    args.IsValid = False
                    Exit Sub
                End If

            Next
        End If

        args.IsValid = True
    End Sub
    ''' <summary>
    ''' DataItem is set only while the grid is data-bound. The edit row of the built-in "dev", "qa"
    ''' and "trbs" categories gets a read-only abbreviation box.
    ''' </summary>
    Private Sub CategoriesGrid_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles CategoriesGrid.ItemCreated
        If e.Item.ItemType = ListItemType.EditItem Then
            'abbreviation of the categories added by default when creating the project is readonly
            If Not e.Item.DataItem Is Nothing Then
                If CType(e.Item.DataItem, Category).Abbreviation = "dev" Or CType(e.Item.DataItem, Category).Abbreviation = "qa" _
                    Or CType(e.Item.DataItem, Category).Abbreviation = "trbs" Then

                    CType(e.Item.FindControl("EditAbbreviation"), TextBox).ReadOnly = True
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Uses the DataSource bound in this request, or else the Session list, and maps each row to
    ''' its category through DataSetIndex. Delete is hidden for the built-in abbreviations and for
    ''' categories CategoryService says cannot be removed. Every delete button gets a confirmation
    ''' from resource "mes8".
    ''' </summary>
    Private Sub CategoriesGrid_PreRender(ByVal sender As Object, ByVal e As EventArgs) Handles CategoriesGrid.PreRender
        Dim c As Category
        Dim cl As CategoryCollection
        cl = CType(IIf(CategoriesGrid.DataSource Is Nothing, Session("catArray"), CategoriesGrid.DataSource), CategoryCollection)

        If cl Is Nothing Then Return

        For Each item As DataGridItem In CategoriesGrid.Items
            If item.ItemType = ListItemType.Item Or item.ItemType = ListItemType.AlternatingItem Then
                c = CType(cl(item.DataSetIndex), Category)
                'ZalteRex requires every project to have at least 3 categories - trbs, dev and qa. So they cant be removed.
                If c.Abbreviation = "dev" Or c.Abbreviation = "qa" _
                    Or c.Abbreviation = "trbs" Or Not CategoryService.CanRemove(c.CategoryID) Then

                    CType(item.FindControl("CatDeleteButton"), ImageButton).Visible = False
                End If
                CType(item.FindControl("CatDeleteButton"), ImageButton).Attributes.Add("onclick", "return confirm('" + RM.GetResourceString("mes8") + "')")
            ElseIf item.ItemType = ListItemType.EditItem Then
                If Not item.DataItem Is Nothing Then
                    If CType(item.DataItem, Category).Abbreviation = "dev" Or CType(item.DataItem, Category).Abbreviation = "qa" _
                        Or CType(item.DataItem, Category).Abbreviation = "trbs" Or Not CategoryService.CanRemove(CType(item.DataItem, Category).CategoryID) Then

                        CType(item.FindControl("EditAbbreviation"), TextBox).ReadOnly = True
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Kept in ViewState, so it lasts only for this page's postbacks. Example: setting "Name" when
    ''' empty stores it without toggling; setting "Name" again flips SortAscending from True to
    ''' False.
    ''' </summary>
    Public Property SortField() As String
        Get
            Dim o As Object = Me.ViewState.Item("SortField")
            If o Is Nothing Then
                Return String.Empty
            End If
            Return CStr(o)
        End Get
        Set(ByVal Value As String)
            If (Value = SortField) Then
                ' sort field is the same then toggle
                SortAscending = Not SortAscending
            End If
            Me.ViewState.Item("SortField") = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to ascending (True) until a value is stored in ViewState.
    ''' </summary>
    Public Property SortAscending() As Boolean
        Get
            Dim o As Object = Me.ViewState.Item("SortAscending")
            If o Is Nothing Then
                Return True
            End If
            Return CBool(o)
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState.Item("SortAscending") = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps "Name", "Abbrev" and "Duration" to the category fields; any other text sorts by Name. A
    ''' Nothing list is ignored.
    ''' </summary>
    Private Sub SortGridData( _
        ByVal list As CategoryCollection, ByVal sortField As String, _
        ByVal asc As Boolean)

        Dim sortf As CategoryCollection.CategoryFields
        Dim str As String = sortField

        Select Case str
            Case "Name"
                sortf = ZalteRex.BusinessLogic.Entities.CategoryCollection.CategoryFields.[Name]
            Case "Abbrev"
                sortf = ZalteRex.BusinessLogic.Entities.CategoryCollection.CategoryFields.Abbreviation
            Case "Duration"
                sortf = ZalteRex.BusinessLogic.Entities.CategoryCollection.CategoryFields.Duration
            Case Else
                ' default
                sortf = ZalteRex.BusinessLogic.Entities.CategoryCollection.CategoryFields.[Name]
        End Select

        If Not list Is Nothing Then list.Sort(sortf, asc)
    End Sub

    ''' <summary>
    ''' An unrecognised field name leaves sortf at the enum's zero value. The list is sorted in
    ''' place.
    ''' </summary>
    Private Sub SortGridData( _
        ByVal list As ProjectMemberCollection, ByVal sortField As String, _
        ByVal asc As Boolean)

        If list Is Nothing Then Exit Sub

        Dim sortf As ZalteRex.BusinessLogic.Entities.UserCollection.UserFields
        Dim str As String = sortField

        Select Case str
            Case "Name"
                sortf = UserCollection.UserFields.Name
            Case "RoleName"
                sortf = UserCollection.UserFields.RoleName
            Case "Status"
                sortf = UserCollection.UserFields.Status
        End Select

        list.Sort(sortf, asc)
    End Sub
#End Region

    ''' <summary>
    ''' A delete needs a saved project and Edit right on it. Then the delete right decides: All
    ''' allows it, Own allows it only for the owner, anything else refuses.
    ''' </summary>
    Private Function CanDeleteProject() As Boolean
        If CurrentProject Is Nothing OrElse CurrentProject.ProjectID = 0 Then Return False
        If PermissionService.ProjectDemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject, CurrentProject) <> SecurityDemandObjectResultEnum.Edit Then Return False
        Select Case PermissionService.CanDeleteRight(CurrentUser, ObjectTypeEnum.Project)
            Case SecurityDemandListResultEnum.All
                Return True
            Case SecurityDemandListResultEnum.Own
                Return CurrentProject.IsOwner(CurrentUser.UserID)
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Uses DemandObjectRight without the project context, unlike CanDeleteProject; only Edit
    ''' counts as permission to remove attachments.
    ''' </summary>
    Private Function CheckRightsToDelete() As Boolean

        Select Case PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, CurrentProject)
            Case SecurityDemandObjectResultEnum.Edit
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' Binding activity log when attachments are edited
    Private Sub Uploader_AttachAdded() Handles Uploader.AttachAdded
        ' Refreshes the history after an upload only when the user's options show workflow
        ' history.
        If (CurrentUser.UserOptions.ShowWflHistory) Then
            BindWflHistory()
        End If
    End Sub

    ''' <summary>
    ''' Reports the outcome through Session("CanRemove"). A new project always allows removal, since
    ''' nothing is stored yet. An existing one allows it only with Edit right, and then deletes the
    ''' stored attachment with that file name and refreshes the history.
    ''' </summary>
    Private Sub Uploader_RemovedItem(ByVal astrFn As String) Handles Uploader.RemovedItem
        Dim att As Attachment

        If CurrentProject.ProjectID > 0 Then
            att = CurrentProject.Attachments.GetAttachByFileName(astrFn)

            If CheckRightsToDelete() Then
                Session("CanRemove") = True
                If (att IsNot Nothing) Then
                    AttachmentService.RemoveAttachment(att, CurrentUser)

                    If (CurrentUser.UserOptions.ShowWflHistory) Then
                        BindWflHistory()
                    End If
                End If
            Else
                Session("CanRemove") = False
            End If
        Else
            Session("CanRemove") = True
        End If
    End Sub


    Private Sub cvDescrTag_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvDescrTag.ServerValidate
        ' Validate XSS vulnerability... (SECURITY FIX)
        args.IsValid = Not Tools.ValidateTags(args.Value)
    End Sub

    Private Sub cvProjName_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvProjName.ServerValidate
        ' Validate XSS vulnerability... (SECURITY FIX)
        args.IsValid = (args.Value = TTSecurity.CleanStringRegex(args.Value))
    End Sub

    ''' <summary>
    ''' Passed to the uploader as a callback: Project for a saved project, None while ProjectID is
    ''' 0.
    ''' </summary>
    Public Function GetPageType() As UploadControl.ParentOfControl
        If (CurrentProject.ProjectID > 0) Then Return UploadControl.ParentOfControl.Project Else Return UploadControl.ParentOfControl.None
    End Function

    ''' <summary>
    ''' The uploader's parent object: the project once it has an ID, Nothing before that.
    ''' </summary>
    Public Function GetAttachParent() As Object
        If CurrentProject.ProjectID > 0 Then
            Return CurrentProject
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' On the first request, fills the priority list from PriorityService, using "Name" as text and
    ''' "Number" as value. An existing project selects its own priority. A new one selects the third
    ''' item when more than two exist, otherwise the first. When going back, no default is chosen
    ''' here.
    ''' </summary>
    Private Sub BindPriority()
        ' First, checking if this is the first entry into the page
        If Not IsPostBack Then
            ' Then grabbing existing priorities and putting them into the dropdown
            Dim dr As DataRow
            Dim dt As DataTable

            dt = PriorityService.Mapper.GetPrioritiesList()

            For Each dr In dt.Rows
                Priority.Items.Add(New ListItem(CStr(dr("Name")), CStr(dr("Number"))))
            Next

            ' Selecting the medium (normal) priority by default
            If CurrentProject.ProjectID > 0 Then
                Priority.Items.FindByValue(CurrentProject.Priority).Selected = True
            Else
                If Priority.Items.Count > 2 And Not IsGoingBack Then
                    Priority.SelectedIndex = 2
                ElseIf Not IsGoingBack Then
                    Priority.SelectedIndex = 0
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only an exactly empty description fails; a description of spaces passes.
    ''' </summary>
    Public Sub Description_Validate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)

        ' Project Description is mandatory
        If Description.Text = "" Then
            args.IsValid = False
            Return
        End If
        args.IsValid = True
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' WithEvents lets the Handles clauses above receive the uploader's AttachAdded and RemovedItem
    ''' events.
    ''' </summary>
    Protected WithEvents Uploader As UploadControl
#End Region 'Web Form Designer Generated Code

    Protected WithEvents projectBilling As ProjectBilling
    Protected WithEvents wHistory As WflHistory

    Protected WithEvents custFields As CustomFieldsCtrl

    ''' <summary>
    ''' Raised by DoSave after every successful add or update.
    ''' </summary>
    Public Event ProjectSaved(ByVal projectID As Integer)
End Class
