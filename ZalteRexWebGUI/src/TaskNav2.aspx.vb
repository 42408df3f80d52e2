' Shows the current user a filterable tree of projects and their tasks, bugs and requests, and
' lets them copy selected tasks into another project. On first load Page_Load restores saved
' control values from Storage and fills the filter lists. It also handles the "expanded" and
' "fullpagecallback" query commands. Click handlers change the filter or sort and save them back
' to Storage and session. Page_PreRender1 then calls BindTopLevel on every request:
' PrepareVisibleHash loads the rows into _tasksDV and _visibleHash before the tree binds, and the
' tree pulls each level's children back through tasks_BindSubItems. The filter object under
' session key "TaskGridFilter" is shared and changed in place by each of these steps.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.PermissionSystem

Public Class TaskNav2
    Inherits ZalteRex.Common.LocalizedPage

    Protected WithEvents Image3 As System.Web.UI.WebControls.Image
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents Image4 As System.Web.UI.WebControls.Image
    Protected WithEvents urlBase As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Tree control for projects and tasks; its ExpandedItems holds project IDs as positive numbers
    ''' and task IDs negated, and every method here that reads or writes it relies on that sign
    ''' rule.
    ''' </summary>
    Protected WithEvents hgTasks As tvTasks
    Protected WithEvents ddlType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblFilter As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ddlProjects As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tblNoData As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents spanLinearList As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ddlCategory As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlSortTasks As System.Web.UI.WebControls.DropDownList
    Protected WithEvents aFromBox As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents aToBox As System.Web.UI.HtmlControls.HtmlAnchor
    Protected WithEvents DateFromCompare As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RequiredFieldValidator2 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents spanShowComplTasks As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents FromD As JSCalendar.JSCalendarControl
    Protected WithEvents ToD As JSCalendar.JSCalendarControl
    Protected WithEvents Projects As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Hidden field holding the selected task IDs as one string, which btnCopy_Click1 passes
    ''' unchanged to CopyTasks; an empty value means nothing is selected.
    ''' </summary>
    Protected WithEvents ids As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents ddlSortOrder As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnCopy As SharedControls.MyImageButton
    Protected WithEvents ddlCustomer As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlAssignedTo As System.Web.UI.WebControls.DropDownList
    Protected WithEvents NewBugButton As SharedControls.MyImageButton
    Protected WithEvents NewRequestButton As SharedControls.MyImageButton
    Protected WithEvents btnImportCsv As SharedControls.MyImageButton
    Protected WithEvents NewTaskButton As SharedControls.MyImageButton

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' Because view state is off, tblNoData keeps no visibility between requests, so
        ' TasksDataBind must set it again on every render.
        tblNoData.EnableViewState = False
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Gives the tree control a reference to this page before any binding or callback below
        ' uses it.
        hgTasks.TaskNav2Parent = Me
        Session("isGetUrl") = True
        Session("goBackUrl") = "TaskNav2.aspx"
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' On a first GET, saved control values are loaded and applied before the filter lists
            ' are rebuilt further down.
            Storage.Load()
            Storage.PopulateControls()
        End If

        Dim si As ZalteRex.Common.StorageItem
        ' "expanded=none" collapses everything and saves the now empty expansion list, so later
        ' requests that load Storage also start collapsed.
        If Request.QueryString("expanded") = "none" Then
            hgTasks.ExpandedItems.Clear()
            si = New ZalteRex.Common.StorageItem()
            ' FromControl builds the item that is saved, so the StorageItem created on the line
            ' above is simply replaced.
            si = ZalteRex.Common.StorageItem.FromControl(hgTasks, hgTasks.ID, hgTasks.ExpandedItems)
            Storage.AddItem(si)
            Storage.Save()
        End If
        ' "expanded=all" rebuilds the expansion list from scratch: every project the user can list
        ' as a positive ID, then every task (completed ones only if the user option says so) as a
        ' negated ID, for example project 12 becomes 12 and task 7 becomes -7.
        If Request.QueryString("expanded") = "all" Then
            hgTasks.ExpandedItems.Clear()
            Dim dtProjects As DataTable = BusinessLogic.Operations.ProjectService.TGRequestList(CurrentUser)
            Dim pj As DataRow
            For Each pj In dtProjects.Rows
                hgTasks.ExpandedItems.Add(pj("ID"))
            Next
            Dim tasks As BusinessLogic.Entities.TaskCollection = BusinessLogic.Operations.TaskService.Mapper.GetAllTasks(CurrentUser.UserOptions.ShowCompletedTasks)
            Dim task As BusinessLogic.Entities.Task
            For Each task In tasks
                hgTasks.ExpandedItems.Add(-task.TaskID)
            Next
            si = New ZalteRex.Common.StorageItem()
            si = ZalteRex.Common.StorageItem.FromControl(hgTasks, hgTasks.ID, hgTasks.ExpandedItems)
            Storage.AddItem(si)
            Storage.Save()
        End If
        ' Gives client script the absolute root of the application: scheme, "://", host with port,
        ' the application's virtual path, and a trailing slash.
        urlBase.Value = System.Web.HttpContext.Current.Request.Url.Scheme + "://" + System.Web.HttpContext.Current.Request.Url.Authority + System.Web.HttpRuntime.AppDomainAppVirtualPath + "/"


        ' The tree asks this page for each level's rows through this delegate, so it must be set
        ' before any callback or data binding below.
        hgTasks.BindSubItems = AddressOf Me.tasks_BindSubItems

        ' A full-page callback sends its event name and "param" argument straight to the tree's
        ' callback handler; the returned string is not used here.
        If (Not Request.QueryString("fullpagecallback") Is Nothing) And (Not IsPostBack) Then
            Dim paramstr As String = Request.QueryString("param").ToString
            Dim result As String = hgTasks.RaiseCallbackEvent(Request.QueryString("fullpagecallback"), paramstr, True)
        End If

        ' Filter lists, saved sort and copy-target projects are set up only on a first GET that is
        ' not a callback. After postbacks the controls keep their values through view state.
        If (Not IsPostBack And Request.QueryString("callback") Is Nothing) Then
            Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams
            BindFilterData()
            fltr = TakeFilterData()
            ' GetSortString(False) reuses the sort already in session when one exists; the " DESC"
            ' suffix is stripped so the field dropdown can be matched by plain field name.
            Dim sortstr As String = GetSortString(False)
            ddlSortOrder.SelectedValue = Session("TaskGridSortDesc")
            ddlSortTasks.SelectedValue = sortstr.Replace(" DESC", "")
            BindProjects()
        End If

        ' Checked on every request, so the button follows the user's current create rights on any
        ' project.
        NewTaskButton.Enabled = CanCreateItem(PermissionSystem.ObjectTypeEnum.Task)
    End Sub

    ''' <summary>
    ''' Lazily loads the full task list once and keeps it in PagePersistentObject, so later reads
    ''' reuse that stored table instead of querying again.
    ''' </summary>
    Protected ReadOnly Property FullTaskList() As DataTable
        Get
            If PagePersistentObject("FullTaskList") Is Nothing Then
                PagePersistentObject("FullTaskList") = BusinessLogic.Operations.TaskService.Mapper.RequestFullList()
            End If
            Return PagePersistentObject("FullTaskList")
        End Get
    End Property

    ''' <summary>
    ''' Rows loaded by PrepareVisibleHash for the current level; tasks_BindSubItems builds new views
    ''' over its table, so PrepareVisibleHash must run first in the same request.
    ''' </summary>
    Dim _tasksDV As DataView

    ''' <summary>
    ''' Returns the child rows for one tree node as a fresh DataView over _tasksDV's table. A
    ''' positive parentID is a project; zero or a negative value is matched against the ParentID
    ''' column as passed, without removing the sign. With countOnly the caller only needs the count,
    ''' so no sort is applied and nothing is written to session.
    ''' </summary>
    Public Function tasks_BindSubItems(ByVal parentID As Integer, ByVal countOnly As Boolean) As DataView
        ' Uses the shared session filter if one exists; otherwise TakeFilterData builds it from
        ' the current control values and stores it.
        Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams = Session("TaskGridFilter")
        If fltr Is Nothing Then
            fltr = TakeFilterData()
        End If
        hgTasks.IsProjectBinding = False
        Dim bkupAssignTo As Integer = fltr.taskAssigneeID

        If parentID > 0 Then
            tasks_BindSubItems = New DataView(_tasksDV.Table)
            If fltr.IsLinearList Then
                ' In linear-list mode all of the project's rows are shown at one level; in tree
                ' mode only rows with tsParID = 0 sit directly under the project, and deeper rows
                ' appear when their parent task is opened.
                tasks_BindSubItems.RowFilter = "ProjID = " & parentID
            Else
                tasks_BindSubItems.RowFilter = "ProjID = " & parentID & " AND tsParID = 0"
            End If
        Else
            tasks_BindSubItems = New DataView(_tasksDV.Table)
            ' For example, parentID -7 keeps rows whose ParentID equals -7.
            tasks_BindSubItems.RowFilter = "ParentID = " & parentID
        End If

        If Session("TaskGridSortField") IsNot Nothing Then
            If Not countOnly Then
                ' The sort string comes from GetSortString, such as a field name or a field name
                ' followed by " DESC".
                tasks_BindSubItems.Sort = Session("TaskGridSortField").ToString
            End If
        End If
        If Not countOnly Then
            ' Records the displayed order as negated IDs under a per-node key. For example, rows 3
            ' and 5 under project 12 store {-3, -5} as "TaskIDs12"; an empty view stores an empty
            ' array.
            Dim ids As Integer() = New Integer(tasks_BindSubItems.Count - 1) {}
            For i As Integer = 0 To tasks_BindSubItems.Count - 1
                ids(i) = -tasks_BindSubItems.Item(i)("ID")
            Next
            Session("TaskIDs" & parentID) = ids
        End If
        ' Puts back the assignee value read at entry onto the shared session filter object.
        fltr.taskAssigneeID = bkupAssignTo
    End Function

    ' ----------------------------------------------------------------------
    ' Visible Hash table is used to creating all task IDs that must be in the tree
    ' (to not allow collapsing folders with visible children)
    ' ----------------------------------------------------------------------
    Private _visibleHash As New Hashtable
    ''' <summary>
    ''' IDs of every task, bug and request the user is authorized for, merged by PrepareVisibleHash
    ''' and passed to each TGRequestList call it makes.
    ''' </summary>
    Private _authTaskIDs() As Integer

    Public ReadOnly Property VisibleHash() As Hashtable
        Get
            Return _visibleHash
        End Get
    End Property

    ''' <summary>
    ''' Reads columns by position: column 1 is the key (negated when negID is True) and column 0 the
    ''' stored value. When an ID repeats, the first row seen keeps its entry.
    ''' </summary>
    Private Sub PrepareVisibleHashAddToHash(ByVal dv As DataView, ByVal negID As Boolean)
        For Each drv As DataRowView In dv
            Dim id As Integer = drv(1) * IIf(negID, -1, 1)
            If Not _visibleHash.Contains(id) Then
                _visibleHash.Add(id, drv(0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds _visibleHash and _tasksDV for one tree level. A parentID of 0 means the project
    ''' list, a positive value one project, and a negative value one task. Rows are requested
    ''' separately for "view all" and "view own" projects, with the shared filter's taskOwnerID set
    ''' to 0 or to the current user before each query. That owner value stays on the session filter
    ''' afterwards.
    ''' </summary>
    Public Sub PrepareVisibleHash(ByVal parentID As Integer)
        Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams = Session("TaskGridFilter")
        If fltr Is Nothing Then
            fltr = TakeFilterData()
        End If

        _authTaskIDs = PermissionSystem.PermissionService.GetAuthorizedTaskList(CurrentUser, 0)
        Dim arAuthBugIDs() As Integer = PermissionSystem.PermissionService.GetAuthorizedBugList(CurrentUser, 0)
        Dim arAuthReqIDs() As Integer = PermissionSystem.PermissionService.GetAuthorizedRequestList(CurrentUser, 0)
        Dim tempAuthTaskIDs As New ArrayList()
        tempAuthTaskIDs.AddRange(_authTaskIDs)
        tempAuthTaskIDs.AddRange(arAuthBugIDs)
        tempAuthTaskIDs.AddRange(arAuthReqIDs)
        ' Tasks, bugs and requests are merged into one ID array so a single list can be passed to
        ' each query.
        _authTaskIDs = tempAuthTaskIDs.ToArray(GetType(Integer))

        ' An empty authorization list is replaced by a two-element array of zeros, so the array
        ' passed on always has at least one entry.
        If _authTaskIDs.Length = 0 Then
            ReDim _authTaskIDs(1)
            _authTaskIDs(1) = 0
        End If
        _visibleHash.Clear()

        Dim tasksBuf As DataView
        Dim topTasksDV As DataView

        If parentID >= 0 Then
            If parentID = 0 Then
                ' At the root, each allowed project goes into exactly one bucket: "ViewAllTasks"
                ' wins, "ViewOwnTasks" applies only when view-all is absent, and projects with
                ' neither are left out.
                Dim prjDT As DataTable = PermissionService.GetAllowedProjectsWithPermissions(CurrentUser).Tables(0)

                Dim tmpProjectIDsViewAll As New ArrayList()
                Dim tmpProjectIDsViewOwn As New ArrayList()
                For Each projectRow As DataRow In prjDT.Rows
                    Dim p As PermissionSet = PermissionSet.FromXml(projectRow("Security"))
                    If p.GetPermission("ViewAllTasks") Then
                        tmpProjectIDsViewAll.Add(projectRow("ProjectID"))
                    ElseIf p.GetPermission("ViewOwnTasks") Then
                        tmpProjectIDsViewOwn.Add(projectRow("ProjectID"))
                    End If
                Next
                If tmpProjectIDsViewAll.Count <> 0 Then
                    fltr.taskOwnerID = 0
                    topTasksDV = BusinessLogic.Operations.TaskService.TGRequestList(True, tmpProjectIDsViewAll.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, True, _authTaskIDs).DefaultView
                    PrepareVisibleHashAddToHash(topTasksDV, False)
                End If
                If tmpProjectIDsViewOwn.Count <> 0 Then
                    fltr.taskOwnerID = CurrentUser.UserID
                    topTasksDV = BusinessLogic.Operations.TaskService.TGRequestList(True, tmpProjectIDsViewOwn.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, True, _authTaskIDs).DefaultView
                    PrepareVisibleHashAddToHash(topTasksDV, False)
                End If
            Else ' parentID > 0
                ' For a single project, IsOnlyMyTasks decides whether rows are limited to the
                ' current user's own tasks.
                If IsOnlyMyTasks(parentID) Then
                    fltr.taskOwnerID = CurrentUser.UserID
                Else
                    fltr.taskOwnerID = 0
                End If
                topTasksDV = BusinessLogic.Operations.TaskService.TGRequestList(True, New Integer() {parentID}, fltr.IsLinearList, fltr, True, _authTaskIDs).DefaultView
            End If
        End If


        ' -----------------------------------------------------
        ' the code enumeraters top-level projects and tasks and add to visible hash their first level children
        ' -----------------------------------------------------

        Dim t0 As New ArrayList
        Dim t0o As New ArrayList
        Dim t1 As New ArrayList
        Dim t1o As New ArrayList
        If parentID >= 0 Then
            Dim id As Integer
            ' Sorts the open nodes: expanded projects go into t0 or t0o by the user's view rights,
            ' and expanded tasks go into t1 or t1o by the rights on their project, with the task
            ' ID made positive again.
            For Each id In hgTasks.ExpandedItems
                If (id > 0) Then
                    If IsOnlyMyTasks(id) Then
                        t0o.Add(id)
                    Else
                        t0.Add(id)
                    End If
                Else
                    ' A task that Find cannot locate throws ObjectNotFoundException, and that
                    ' expanded entry is skipped.
                    Try
                        If IsOnlyMyTasks(CType(BusinessLogic.Operations.TaskService.Mapper.Find(-id), BusinessLogic.Entities.Task).ProjectID) Then
                            t1o.Add(-id)
                        Else
                            t1.Add(-id)
                        End If
                    Catch onf As Solvetix.Core.ObjectNotFoundException

                    End Try
                End If
            Next
            ' When binding one project, only that project is queried at project level, whatever
            ' other projects are expanded.
            If parentID > 0 Then
                t0.Clear()
                t0o.Clear()
                If IsOnlyMyTasks(parentID) Then
                    t0o.Add(parentID)
                Else
                    t0.Add(parentID)
                End If
            End If
        Else
            ' For a task node only its own project is queried at project level; if the task cannot
            ' be found, both lists stay empty.
            Try
                Dim prID As Integer = CType(BusinessLogic.Operations.TaskService.Mapper.Find(-parentID), BusinessLogic.Entities.Task).ProjectID
                If IsOnlyMyTasks(prID) Then
                    t0o.Add(prID)
                Else
                    t0.Add(prID)
                End If
            Catch onf As Solvetix.Core.ObjectNotFoundException

            End Try
        End If

        ' Rows returned for the project-level lists go into the hash with negated keys, matching
        ' the sign used for tasks in ExpandedItems.
        If t0.Count <> 0 Then
            fltr.taskOwnerID = 0
            tasksBuf = BusinessLogic.Operations.TaskService.TGRequestList(False, t0.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, True, _authTaskIDs).DefaultView
            PrepareVisibleHashAddToHash(tasksBuf, True)
        End If
        If t0o.Count <> 0 Then
            fltr.taskOwnerID = CurrentUser.UserID
            tasksBuf = BusinessLogic.Operations.TaskService.TGRequestList(False, t0o.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, True, _authTaskIDs).DefaultView
            PrepareVisibleHashAddToHash(tasksBuf, True)
        End If
        ' Combines rows of expanded projects and, in tree mode only, the children of expanded
        ' tasks into one table; each non-empty query either starts tAll or is joined onto it with
        ' ConcatTables.
        If parentID >= 0 Then

            Dim tAll As DataTable = Nothing

            Dim t2 As DataTable
            Dim t2o As DataTable

            Dim t3 As DataTable
            Dim t3o As DataTable

            If t0.Count <> 0 Then
                fltr.taskOwnerID = 0
                t2 = BusinessLogic.Operations.TaskService.TGRequestList(True, t0.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, False, _authTaskIDs)
                If tAll Is Nothing Then
                    tAll = t2
                Else
                    tAll = Solvetix.Core.Data.SQLDataCommandHelper.ConcatTables(tAll, t2)
                End If
            End If
            If t0o.Count <> 0 Then
                fltr.taskOwnerID = CurrentUser.UserID
                t2o = BusinessLogic.Operations.TaskService.TGRequestList(True, t0o.ToArray(GetType(Integer)), fltr.IsLinearList, fltr, False, _authTaskIDs)
                If tAll Is Nothing Then
                    tAll = t2o
                Else
                    tAll = Solvetix.Core.Data.SQLDataCommandHelper.ConcatTables(tAll, t2o)
                End If
            End If
            If (Not fltr.IsLinearList) Then
                If t1.Count <> 0 Then
                    fltr.taskOwnerID = 0
                    t3 = BusinessLogic.Operations.TaskService.TGRequestList(False, t1.ToArray(GetType(Integer)), False, fltr, False, _authTaskIDs)
                    If tAll Is Nothing Then
                        tAll = t3
                    Else
                        tAll = Solvetix.Core.Data.SQLDataCommandHelper.ConcatTables(tAll, t3)
                    End If
                End If
                If t1o.Count <> 0 Then
                    fltr.taskOwnerID = CurrentUser.UserID
                    t3o = BusinessLogic.Operations.TaskService.TGRequestList(False, t1o.ToArray(GetType(Integer)), False, fltr, False, _authTaskIDs)
                    If tAll Is Nothing Then
                        tAll = t3o
                    Else
                        tAll = Solvetix.Core.Data.SQLDataCommandHelper.ConcatTables(tAll, t3o)
                    End If
                End If
            End If
            ' If no list had entries, _tasksDV keeps whatever it already held.
            If Not tAll Is Nothing Then
                _tasksDV = tAll.DefaultView
            End If

        Else
            Try
                ' The owner limit follows the rights on the task's project; if the task is not
                ' found, taskOwnerID keeps its previous value.
                If IsOnlyMyTasks(CType(BusinessLogic.Operations.TaskService.Mapper.Find(-parentID), BusinessLogic.Entities.Task).ProjectID) Then
                    fltr.taskOwnerID = CurrentUser.UserID
                Else
                    fltr.taskOwnerID = 0
                End If
            Catch ex As Solvetix.Core.ObjectNotFoundException

            End Try

            _tasksDV = BusinessLogic.Operations.TaskService.TGRequestList(False, New Integer() {-parentID}, fltr.IsLinearList, fltr, False, _authTaskIDs).DefaultView

        End If

    End Sub

    ''' <summary>
    ''' Binds the tree's top level from the current filter: one project's tasks when a project is
    ''' chosen, otherwise the project list. PrepareVisibleHash is called first each time so the rows
    ''' for tasks_BindSubItems are loaded.
    ''' </summary>
    Private Sub BindTopLevel()

        Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams = TakeFilterData()

        If fltr.projectID <> 0 Then
            PrepareVisibleHash(fltr.projectID)
            TasksDataBind(tasks_BindSubItems(fltr.projectID, False))

        Else
            hgTasks.IsProjectBinding = True
            ' The project list is only fetched when the tree has no data source yet in this
            ' request.
            If hgTasks.DataSource Is Nothing Then
                hgTasks.DataSource = BusinessLogic.Operations.ProjectService.TGRequestList(CurrentUser).DefaultView
            End If
            PrepareVisibleHash(0)
            TasksDataBind(hgTasks.DataSource)
        End If

        ' When completed tasks are hidden, the completed-tasks note is shown in place of the
        ' linear-list note; otherwise the linear-list note follows the filter.
        If Not CurrentUser.UserOptions.ShowCompletedTasks Then
            spanLinearList.Visible = False
            spanShowComplTasks.Visible = True
        Else
            spanLinearList.Visible = fltr.IsLinearList
            spanShowComplTasks.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Binds the tree and toggles the no-data table, the copy button and the copy-target list
    ''' together, so they all match the tree's result.
    ''' </summary>
    Private Sub TasksDataBind(ByVal dv As DataView)
        hgTasks.DataSource = dv
        hgTasks.DataBind()
        If hgTasks.IsEmpty Then
            hgTasks.Visible = False
            tblNoData.Visible = True
            btnCopy.Enabled = False
            Projects.Enabled = False
        Else
            hgTasks.Visible = True
            tblNoData.Visible = False
            btnCopy.Enabled = True
            Projects.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Rebuilds every filter list, each starting with its "all" entry, and reapplies saved
    ''' selections through Storage after each list is filled. The "all" values differ by list: "0"
    ''' for projects, customers and assignees, "" for status and category, and a single space for
    ''' type.
    ''' </summary>
    Private Sub BindFilterData()
        Storage.Load()

        ddlProjects.Items.Clear()
        ddlProjects.Items.Add(New ListItem(RM.GetResourceString("all_items"), 0))
        Dim dv As DataView = BusinessLogic.Operations.ProjectService.TGRequestList(CurrentUser).DefaultView
        ' Holds the listed project IDs so the category list below includes only categories for
        ' those projects; with no projects the array is empty.
        Dim aProjectIDs(dv.Count - 1) As Integer

        Dim i As Integer
        For i = 0 To dv.Count - 1
            ddlProjects.Items.Add(New ListItem(dv(i)("Title"), dv(i)("ID")))
            aProjectIDs(i) = dv(i)("ID")
        Next
        Storage.PopulateControls(ddlProjects)

        ddlStatus.Items.Clear()
        ddlStatus.Items.Add(New ListItem(RM.GetResourceString("all_items"), ""))
        Dim dvsRow As DataRowView
        For Each dvsRow In BusinessLogic.Operations.StatusService.Mapper.RequestStatusNamesList(BusinessLogic.Entities.Status.StatusFields.Task).DefaultView
            ddlStatus.Items.Add(dvsRow("StatusName"))
        Next
        ' The extra "Unfinished" entry uses the same text for its display and its value.
        ddlStatus.Items.Add(New ListItem("Unfinished"))
        Storage.PopulateControls(ddlStatus)

        ddlType.Items.Clear()

        ddlType.Items.Add(New ListItem(RM.GetResourceString("all_items"), " "))
        ddlType.Items.Add(New ListItem(RM.GetResourceString("bug_name"), "B"))
        ddlType.Items.Add(New ListItem(RM.GetResourceString("request_name"), "R"))
        ddlType.Items.Add(New ListItem(RM.GetResourceString("task_name"), "T"))
        Storage.PopulateControls(ddlType)

        Dim dvCategoryRow As DataRowView
        ddlCategory.Items.Clear()
        ddlCategory.Items.Add(New ListItem(RM.GetResourceString("all_items"), ""))
        For Each dvCategoryRow In BusinessLogic.Operations.CategoryService.Mapper.RequestCategories(aProjectIDs)
            ddlCategory.Items.Add(New ListItem(dvCategoryRow("Name"), dvCategoryRow("Abbreviation")))
        Next
        Storage.PopulateControls(ddlCategory)

        Dim dvCustomer As DataTable

        ddlCustomer.Items.Clear()
        ddlCustomer.Items.Add(New ListItem(RM.GetResourceString("all_items"), "0"))
        dvCustomer = BusinessLogic.Operations.CustomerService.RequestList(CurrentUser)
        Dim dvCustomerRow As DataRowView
        If Not dvCustomer Is Nothing Then
            For Each dvCustomerRow In dvCustomer.DefaultView
                ddlCustomer.Items.Add(New ListItem(dvCustomerRow("CompanyName"), dvCustomerRow("CustomerID")))
            Next
        End If
        ' Integer.MaxValue marks the "no customer" choice, so it cannot clash with the 0 used for
        ' "all".
        ddlCustomer.Items.Add(New ListItem(RM.GetResourceString("without_customer"), Integer.MaxValue)) ' The variant for request w/o customer

        ddlAssignedTo.Items.Clear()
        ddlAssignedTo.Items.Add(New ListItem(RM.GetResourceString("all_items"), "0"))
        Dim dvUser As DataView = BusinessLogic.Operations.UserService.RequestList(CurrentUser).DefaultView
        Dim dvUserRow As DataRowView
        For Each dvUserRow In dvUser
            ddlAssignedTo.Items.Add(New ListItem(dvUserRow("DisplayName"), dvUserRow("UserID")))
        Next
        ' Integer.MaxValue marks the "unassigned" choice in the same way as for customers.
        ddlAssignedTo.Items.Add(New ListItem("Unassigned", Integer.MaxValue)) ' The variant for request w/o assigned user
        ' Customer and assignee selections are restored only after both lists are fully built.
        Storage.PopulateControls(ddlCustomer)
        Storage.PopulateControls(ddlAssignedTo)
        Storage.PopulateControls(ddlSortTasks)
        Storage.PopulateControls(ddlSortOrder)
        Storage.PopulateControls(FromD)
        Storage.PopulateControls(ToD)
    End Sub

    Private Sub NewTaskButton_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewTaskButton.Click
        Response.Redirect("TaskDetails.aspx")
    End Sub

#Region "CopyTasks"

    ''' <summary>
    ''' Returns True when the user may see only their own tasks in the project: "ViewOwnTasks"
    ''' granted and "ViewAllTasks" not. A project missing from the user's allowed list also returns
    ''' True. Each call fetches the permission table again.
    ''' </summary>
    Private Function IsOnlyMyTasks(ByVal projectID As Object) As Boolean

        Dim prjDT As DataTable = PermissionService.GetAllowedProjectsWithPermissions(CurrentUser).Tables(0)

        For Each projectRow As DataRow In prjDT.Rows
            If projectRow("ProjectID") = projectID Then
                Dim p As PermissionSet = PermissionSet.FromXml(projectRow("Security"))
                Return p.GetPermission("ViewOwnTasks") And Not p.GetPermission("ViewAllTasks")
            End If
        Next
        Return True
    End Function

#End Region

#Region "User Interface"

    ''' <summary>
    ''' Reads the filter controls into the session filter object, reusing the existing instance, and
    ''' stores it back under "TaskGridFilter".
    ''' </summary>
    Private Function TakeFilterData() As BusinessLogic.Operations.TaskService.TaskGridFilterParams
        Dim p As BusinessLogic.Operations.TaskService.TaskGridFilterParams = Session("TaskGridFilter")
        If p Is Nothing Then
            p = New BusinessLogic.Operations.TaskService.TaskGridFilterParams
        End If


        With p
            ' Dates are reset first so an empty or unparsable box means no limit. For example, an
            ' empty From box leaves DateTime.MinValue, and a To box that fails to parse falls back
            ' to DateTime.MaxValue.
            .dateFrom = DateTime.MinValue
            .dateTo = DateTime.MaxValue

            .projectID = CInt(ddlProjects.SelectedValue)
            .taskType = ddlType.SelectedValue
            .taskCategoryAbbr = ddlCategory.SelectedValue

            .taskStatusName = ddlStatus.SelectedValue
            .taskCustomerID = ddlCustomer.SelectedValue
            .taskAssigneeID = ddlAssignedTo.SelectedValue

            If FromD.Date.Trim <> "" Then
                Try
                    .dateFrom = DateTime.Parse(FromD.Date)
                Catch ex As Exception
                    .dateFrom = DateTime.MinValue
                End Try
            End If

            If ToD.Date.Trim() <> "" Then
                Try
                    .dateTo = DateTime.Parse(ToD.Date)
                Catch ex As Exception
                    .dateTo = DateTime.MaxValue
                End Try
            End If

            ' The completed-tasks flag always comes from the user's options, not from a control.
            .showCompletedTasks = CurrentUser.UserOptions.ShowCompletedTasks

        End With

        Session("TaskGridFilter") = p
        Return p
    End Function

    ''' <summary>
    ''' Applies the filter: it stops if any validator fails, otherwise it saves the sort and every
    ''' filter control to Storage. The tree is rebound later by BindTopLevel in PreRender, which
    ''' reads the controls directly.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRefresh.Click
        Dim validator As IValidator
        For Each validator In Validators
            validator.Validate()
        Next

        For Each validator In Validators
            If Not validator.IsValid Then
                Exit Sub
            End If
        Next

        ' When both dates are set and From is later than To, the two texts are swapped so the
        ' range runs forward.
        If Not (FromD.Date = "") And Not (ToD.Date = "") Then
            If Date.Compare(Date.Parse(FromD.Date), Date.Parse(ToD.Date)) > 0 Then
                Dim str As String = ToD.Date
                ToD.Date = FromD.Date
                FromD.Date = str
            End If
        End If

        GetSortString(True)
        Dim si As ZalteRex.Common.StorageItem

        si = ZalteRex.Common.StorageItem.FromControl(ddlType, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlProjects, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlCategory, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlStatus, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlSortTasks, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlSortOrder, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(FromD, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ToD, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlCustomer, "", Nothing)
        Storage.AddItem(si)

        si = ZalteRex.Common.StorageItem.FromControl(ddlAssignedTo, "", Nothing)
        Storage.AddItem(si)

        Storage.Save()
        lblErr.Text = ""
    End Sub

    Private Sub ddlSortTasks_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlSortTasks.SelectedIndexChanged
        GetSortString(True)
    End Sub

    ''' <summary>
    ''' Returns the sort string kept in session. It rebuilds it from the dropdowns when asked to, or
    ''' when nothing is stored yet. Sort order "1" means descending, and the "ID" field flips the
    ''' direction. For example, ID with order 1 gives True Xor True = False, so the result is "ID".
    ''' ID with order 0 gives "ID DESC". Any other field with order 1 gets " DESC".
    ''' </summary>
    Private Function GetSortString(ByVal useControls As Boolean) As String
        If (Not useControls) And Session("TaskGridSortField") Is Nothing Then
            useControls = True
        End If
        If useControls Then
            Session("TaskGridSortDesc") = ddlSortOrder.SelectedValue
            ' CDbl requires the sort-order value to be numeric.
            Dim Desc As Boolean = IIf(CDbl(ddlSortOrder.SelectedValue) = 1, True, False)
            If Desc Xor ddlSortTasks.SelectedValue = "ID" Then
                Session("TaskGridSortField") = ddlSortTasks.SelectedValue & " DESC"
            Else
                Session("TaskGridSortField") = ddlSortTasks.SelectedValue
            End If
        End If
        Return Session("TaskGridSortField")
    End Function

    Private Sub chbSortTasksDesc_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        GetSortString(True)
    End Sub

    ''' <summary>
    ''' Returns True as soon as one authorized project loads and grants the create right for the
    ''' given type. A list with exactly one entry returns False without checking it. Projects that
    ''' throw while loading or checking are skipped.
    ''' </summary>
    Private Function CanCreateItem(ByVal objectType As ZalteRex.PermissionSystem.ObjectTypeEnum) As Boolean

        Dim arActProjectsID() As Integer = ZalteRex.PermissionSystem.PermissionService.GetAuthorizedProjectList(CurrentUser)
        If arActProjectsID.Length = 1 Then
            Return False
        End If

        For Each projectID As Integer In arActProjectsID
            Dim prj As BusinessLogic.Entities.Project
            Try
                prj = BusinessLogic.Operations.ProjectService.Mapper.Find(projectID)
                If PermissionService.ProjectCanCreateRight(CurrentUser, objectType, prj) Then
                    Return True
                End If
            Catch ex As Exception

            End Try
        Next

        Return False

    End Function

    ''' <summary>
    ''' Fills the copy-target list with projects where the user may create tasks; when completed
    ''' projects are hidden, projects with StatusNumber 2 are left out.
    ''' </summary>
    Private Sub BindProjects()

        Projects.Items.Clear()

        Dim projColl As BusinessLogic.Entities.ProjectCollection = BusinessLogic.Operations.ProjectService.Mapper.GetProjects(CurrentUser.UserOptions.ShowCompletedPjs)

        For Each project As BusinessLogic.Entities.Project In projColl
            If PermissionService.ProjectCanCreateRight(CurrentUser, PermissionSystem.ObjectTypeEnum.Task, project) Then
                If Not CurrentUser.UserOptions.ShowCompletedPjs Then
                    If project.StatusNumber <> 2 Then
                        Projects.Items.Add(New ListItem(project.Name, project.ProjectID))
                    End If
                Else
                    Projects.Items.Add(New ListItem(project.Name, project.ProjectID))
                End If

            End If

        Next
        ' With no tree data bound yet, copying is disabled until TasksDataBind enables it again.
        If Not hgTasks Is Nothing Then
            If hgTasks.DataSource Is Nothing Then
                btnCopy.Enabled = False
            End If
        End If

        Projects.SelectedIndex = 0
    End Sub

#End Region
    ''' <summary>
    ''' Copies the selected task IDs into the chosen project. With nothing selected it shows an
    ''' error and rebinds the filters; otherwise it redirects to the first copied task.
    ''' </summary>
    Private Sub btnCopy_Click1(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnCopy.Click
        If ids.Value = "" Then
            lblErr.Text = RM.GetResourceString("errCopyTask")
            BindFilterData()
            Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams = TakeFilterData()
            Dim sortstr As String = GetSortString(False)
            ddlSortOrder.SelectedValue = Session("TaskGridSortDesc")
            ddlSortTasks.SelectedValue = sortstr.Replace(" DESC", "")
            ids.Value = ""
            Return
        End If

        Dim id As Integer
        ' Session("copyTasksException") is passed straight to CopyTasks, and the returned IDs are
        ' wrapped in a CopyTasksHelper stored under "TaskIDStoCopy".
        Dim ar As ArrayList = BusinessLogic.Operations.TaskService.CopyTasks(ids.Value, CInt(Projects.SelectedValue), CurrentUser, Session("copyTasksException"))

        Dim chassip As New ZalteRex.Common.CopyTasksHelper
        chassip.TaskIDS.AddRange(ar)
        chassip.NeedToRedirect = False
        Session("TaskIDStoCopy") = chassip

        ' If CopyTasks returned any IDs, the user goes to the first copied task. Otherwise the
        ' filters, sort and target list are rebuilt and the selection is cleared.
        If CType(Session("TaskIDStoCopy"), ZalteRex.Common.CopyTasksHelper).TaskIDS.Count <> 0 Then

            id = CType(Session("TaskIDStoCopy"), ZalteRex.Common.CopyTasksHelper).TaskIDS(0)
            Response.Redirect("TaskDetails.aspx?id=" + CStr(id))
        Else
            BindFilterData()
            Dim fltr As BusinessLogic.Operations.TaskService.TaskGridFilterParams = TakeFilterData()
            Dim sortstr As String = GetSortString(False)
            ddlSortOrder.SelectedValue = Session("TaskGridSortDesc")
            ddlSortTasks.SelectedValue = sortstr.Replace(" DESC", "")
            ids.Value = ""
            lblErr.Text = ""
            BindProjects()
        End If

    End Sub

    ''' <summary>
    ''' Binding runs in PreRender so it comes after every click handler and sees the filter and sort
    ''' they saved.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        BindTopLevel()
    End Sub

    Private Sub btnImportCsv_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnImportCsv.Click
        Response.Redirect("TaskImportCsv.aspx")
    End Sub


End Class
