' Shows and saves a single task, bug or request record, either as a new record or as an edit of an
' existing one, on top of the ObjectCardPage base class. Page_Load creates the entity through
' TaskService.Mapper and calls readPageMode, which sets _taskPageMode. Bind then merges the lookup
' tables and project members into the typed taskSchema dataset, and Page_Load fills the drop-down
' lists, assignee grid, uploader and workflow history from it. CurrentTask is the shared state
' that every step reads: the base Entity in edit mode, or the page's own _currentTask in add mode.
' SaveObject copies the form into CurrentTask, applies the status and assignee rule, and saves
' through the base class. It then stores the uploaded attachments and passes the result to
' TaskService. _taskPageMode drives the status query, the default and unallowed status codes, and
' which fields are visible, so it must be set before Bind and before any code that reads statuses.
Imports ZalteRex.BusinessLogic
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Common
Imports ZalteRex.DataFacade

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports JSCalendar
Imports DescriptionEditor
Imports System.Globalization
Imports System.Data.SqlTypes
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports Solvetix.Core.Mapping

Partial Public Class TaskDetails
    Inherits ObjectCardPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.taskSchema = New ZalteRex.Common.TaskSchema()
        CType(Me.taskSchema, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'taskSchema
        '
        Me.taskSchema.DataSetName = "TaskSchema"
        Me.taskSchema.Locale = New System.Globalization.CultureInfo("en-US")
        CType(Me.taskSchema, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs the designer setup that creates taskSchema, so the dataset exists before Load or any
    ''' event handler merges data into it.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' The "completed" notice table keeps no view state by default; Bind turns view state back
        ' on only when the record is not hidden, so a notice shown on one request is not restored
        ' on later ones.
        Me.tblCompleted.EnableViewState = False
    End Sub

#Region " Enumerations "
    ''' <summary>
    ''' Chosen on every request in Page_Load, from whether the query string carries a subtaskid
    ''' value.
    ''' </summary>
    Private Enum AddTaskModeEnum
        NewTask
        NewSubtask
    End Enum

#End Region

#Region " Variables "
    ''' <summary>
    ''' Recomputed on every request, so it never carries over between postbacks.
    ''' </summary>
    Private _addTaskMode As AddTaskModeEnum
    ''' <summary>
    ''' Holds the record type the page is working as. It selects the status query, the default and
    ''' unallowed status codes, the visible fields, the page title and the permission object type.
    ''' </summary>
    Private _taskPageMode As Task.TaskTypeEnum
    Private Const dd As String = "1"
#End Region


#Region " Private Methods "
    ''' <summary>
    ''' this method removes the current task and its subtasks from the parent task list
    ''' </summary>
    Private Sub recursiveRemoveShit(ByVal myId As Integer, ByVal startWith As TaskCollection)
        ' Tracks the index of the current item by hand, because For Each gives no index to pass to
        ' RemoveAt.
        Dim x As Integer = 0
        ' A zero id skips the direct search; the recursive calls pass zero because the caller has
        ' already removed that child from the list.
        If myId <> 0 Then
            For Each li As ListItem In Me.parentTask.Items
                If CType(li.Value, Double) = myId Then
                    ' Leaves the loop right after the removal, so the enumerator is not advanced
                    ' over a collection that has just changed.
                    Me.parentTask.Items.RemoveAt(x)
                    Exit For
                End If
                x += 1
            Next
        End If
        If startWith.Count > 0 Then
' After each removal the scan restarts from the first item, because the For Each cannot go on over
' a changed collection; each pass removes at most one item. Example: for list [A, B, C] where B
' and C are in startWith, pass one removes B and recurses into B's subtasks, pass two removes C,
' and pass three finds nothing and ends the loop.
Rep:            x = 0
            For Each li As ListItem In Me.parentTask.Items
                If startWith.FindByID(CType(li.Value, Integer)) IsNot Nothing Then
                    Me.parentTask.Items.RemoveAt(x)
                    ' Recursing with the found child's own Tasks collection removes grandchildren
                    ' and deeper levels as well, so none of the current task's descendants remain
                    ' selectable as its parent.
                    recursiveRemoveShit(0, CType(startWith.FindByID(CType(li.Value, Integer)), Task).Tasks)
                    GoTo Rep
                End If
                x += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Gives the checkbox state for one row of the assignee grid. "enabled" is always True.
    ''' "checked" depends on the mode: in edit mode it marks current assignees; in add mode it
    ''' pre-checks the project's default bug or request assignee. A plain task in add mode, add mode
    ''' with no project, or any other group name falls out of the Select and gets the Boolean
    ''' default of False.
    ''' </summary>
    Protected Function getAssigneeState(ByVal group As String, ByVal userRow As DataRowView) As Boolean
        ' Turns the grid's data row into a User entity, so the comparisons below can use UserID
        ' and the Assignees collection.
        Dim rowUser As User = UserService.Mapper.CreateObject(userRow.Row)
        Select Case group.ToLower
            Case "checked"
                Select Case PageMode
                    Case ObjectCardPageMode.Add
                        If SelectedProject IsNot Nothing Then
                            If _taskPageMode <> Task.TaskTypeEnum.Task Then
                                If rowUser.UserID = SelectedProject.BugAssigneeID And _taskPageMode = Task.TaskTypeEnum.Bug Then
                                    Return True
                                ElseIf rowUser.UserID = SelectedProject.ReqAssigneeID And _taskPageMode = Task.TaskTypeEnum.Request Then
                                    Return True
                                Else
                                    Return False
                                End If
                            End If
                        End If
                    Case ObjectCardPageMode.Edit
                        ' A row is checked only if that user is already in the task's Assignees
                        ' collection.
                        Return CurrentTask.Assignees.Exists(rowUser)
                    Case Else
                        Return False
                End Select
            Case "enabled"
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Collects the DataKeys of checked grid rows. The array always keeps one spare slot at the
    ''' end, which the last ReDim trims off. Example: checked keys 7 and 9 go through ReDim(1) to
    ''' {7, _}, then ReDim Preserve(2) to {7, 9, _}, then the trim to {7, 9}. With no checked rows
    ''' it returns an empty array, not Nothing, so SaveObject's loop from 0 to UBound (which is -1)
    ''' runs zero times.
    ''' </summary>
    Private Function getAssigneeIDList() As Integer()
        Dim iCount As Integer = 0
        Dim iAssigneeIDList() As Integer
        For Each dgi As DataGridItem In Me.dgAss.Items
            ' Only data rows carry a checkbox and a data key; header, footer and separator rows
            ' are skipped.
            If dgi.ItemType = ListItemType.AlternatingItem Or dgi.ItemType = ListItemType.Item Then
                Dim chk As CheckBox = CType(dgi.FindControl("chkUser"), CheckBox)
                If chk.Checked Then
                    Dim temp As Integer = CInt(Me.dgAss.DataKeys(dgi.ItemIndex))
                    iCount += 1
                    If iAssigneeIDList Is Nothing Then
                        ReDim iAssigneeIDList(1)
                    Else
                        ReDim Preserve iAssigneeIDList(UBound(iAssigneeIDList) + 1)
                    End If
                    ' Writes into the slot before the spare last one, which is the position just
                    ' made free by the ReDim above.
                    iAssigneeIDList(UBound(iAssigneeIDList) - 1) = temp
                End If
            End If
        Next

        If iCount > 0 Then
            ReDim Preserve iAssigneeIDList(UBound(iAssigneeIDList) - 1)
            Return iAssigneeIDList
        Else
            Return New Integer() {}
        End If
    End Function

    'currently an object stored in memory
    Public ReadOnly Property CurrentTask() As Task
        Get
            ' In edit mode on the first request, a stored status equal to the unallowed code for
            ' the current type is reset to the default code in memory, but only when the task has
            ' no assignees. Because the result depends on _taskPageMode, reading this property
            ' before readPageMode runs uses that field's initial value.
            If PageMode = ObjectCardPageMode.Edit Then
                If _taskPageMode <> Task.TaskTypeEnum.All And CType(Entity, Task).Status = GetUnallowedStatus() And Not Me.IsPostBack Then
                    If CType(Entity, Task).Assignees.Count = 0 Then
                        CType(Entity, Task).Status = GetDefaultStatus()
                    End If
                End If
                Return CType(Entity, Task)
            Else
                ' A new Task starts with status 0, which is replaced by the type's default code on
                ' first read.
                If _currentTask.Status = 0 Then
                    _currentTask.Status = GetDefaultStatus()
                End If
                Return _currentTask
            End If
        End Get
    End Property

    ''' <summary>
    ''' A new instance is created for each page object, so in add mode the values typed on the form
    ''' are rebuilt from the controls on every postback rather than kept here.
    ''' </summary>
    Private _currentTask As New Task

    ''' <summary>
    ''' The project chosen in the drop-down wins when it holds a real value (not empty and not "0").
    ''' Otherwise the task's own project is used when its ProjectID is nonzero (the Integer is read
    ''' as a Boolean). Otherwise the result is Nothing. The first branch calls
    ''' ProjectService.Mapper.Find each time the property is read.
    ''' </summary>
    Public ReadOnly Property SelectedProject() As Project
        Get
            If projectList.SelectedValue IsNot Nothing AndAlso projectList.SelectedValue <> "0" AndAlso projectList.SelectedValue <> "" Then
                Return ProjectService.Mapper.Find(projectList.SelectedValue)
            ElseIf CurrentTask.ProjectID Then
                Return CurrentTask.Project
            Else
                If projectList.SelectedValue IsNot Nothing AndAlso projectList.SelectedValue <> "0" AndAlso projectList.SelectedValue <> "" Then
                    Return ProjectService.Mapper.Find(projectList.SelectedValue)
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Lazily takes the default view of the status table (table 3, which Bind names DD_Statuses).
    ''' If the card data is missing or that table is empty, the base Bind is run first to load it.
    ''' Setting the property to Nothing forces a fresh view on the next read;
    ''' taskType_SelectedIndexChanged and Page_Load do this after _taskPageMode changes.
    ''' </summary>
    Public Property Statuses() As DataView
        Get
            If _statuses Is Nothing Then
                ' OrElse stops at the first true test, so Tables(3) is never read when objectCard
                ' is Nothing.
                If objectCard Is Nothing OrElse objectCard.Tables(3) Is Nothing OrElse objectCard.Tables(3).Rows.Count = 0 Then
                    MyBase.Bind()
                End If
                _statuses = objectCard.Tables(3).DefaultView
                Dim allowed As Boolean = True
                If CurrentTask.Status = GetUnallowedStatus() Then
                    allowed = False
                ElseIf CurrentTask.Assignees.Count > 0 Then
                    allowed = False
                ElseIf PageMode = ObjectCardPageMode.Add And SelectedProject IsNot Nothing Then
                    If SelectedProject.ProjectID > 0 Then
                        Select Case _taskPageMode
                            Case Task.TaskTypeEnum.Bug
                                If SelectedProject.BugAssigneeID > 0 Then
                                    allowed = False
                                End If
                            Case Task.TaskTypeEnum.Request
                                If SelectedProject.ReqAssigneeID > 0 Then
                                    allowed = False
                                End If
                        End Select
                    End If
                End If
            End If
            Return _statuses
        End Get
        Set(ByVal Value As DataView)
            _statuses = Value
        End Set
    End Property
    Private _statuses As DataView = Nothing

#End Region


#Region " Private Functions "

    ''' <summary>
    ''' Given to the uploader as a delegate. In add mode there is no saved task yet, so the upload
    ''' is not tied to a parent.
    ''' </summary>
    Private Function GetPageType() As UploadControl.ParentOfControl
        Return If(PageMode = ObjectCardPageMode.Add,
                    UploadControl.ParentOfControl.None,
                    UploadControl.ParentOfControl.Task
                   )
    End Function

    ''' <summary>
    ''' In add mode there is no saved task for the uploader to attach files to, so it gets Nothing;
    ''' otherwise it gets CurrentTask.
    ''' </summary>
    Private Function GetAttachParent() As Object
        Return If(PageMode = ObjectCardPageMode.Add, Nothing, CurrentTask)
    End Function

    'in case of a new task, make sure that it owns some standard status and priority!!!
    Private Sub ensureTaskStatusAndPriority()
        ' Acts only in add mode with a real project chosen. The status codes set here match
        ' GetDefaultStatus for each type, and the priority code is fixed. Setting SelectedValue
        ' requires those values to be present in the lists, which is why callers bind the lists
        ' before calling this.
        If Not projectList.SelectedValue.Trim.Length = 0 And Not projectList.SelectedValue.Trim = "0" And PageMode = ObjectCardPageMode.Add Then
            Select Case _taskPageMode
                Case Task.TaskTypeEnum.Task
                    statusList.SelectedValue = Convert.ToInt32(5)
                Case Task.TaskTypeEnum.Bug
                    statusList.SelectedValue = Convert.ToInt32(1)
                Case Else
                    statusList.SelectedValue = Convert.ToInt32(1)
            End Select
            priorityList.SelectedValue = Convert.ToInt32(3)
        End If
    End Sub

    ''' <summary>
    ''' Works on a CopyTasksHelper kept in session, whose TaskIDS list is a queue of tasks still to
    ''' be copied, with the one just handled at its head. The head is dropped. If more remain, the
    ''' page redirects to the next one; otherwise both session keys are cleared and the user
    ''' returns. Example: TaskIDS {12, 15} becomes {15}, then redirects to TaskDetails.aspx?id=15.
    ''' Expects the session entry to be present, which checkWhenCopyingTasks checks first.
    ''' </summary>
    Private Sub bindCopiedTasks()
        Dim _helper As CopyTasksHelper = CType(Session("TaskIDStoCopy"), CopyTasksHelper)
        If _helper.TaskIDS.Count <> 0 Then
            _helper.TaskIDS.RemoveAt(0)
            If _helper.TaskIDS.Count > 0 Then
                Dim nextTaskId As Integer = _helper.TaskIDS(0)
                _helper.NeedToRedirect = True
                Response.Redirect("TaskDetails.aspx?id=" & nextTaskId)
            Else
                _helper.NeedToRedirect = True
                Session("ParentTask") = Nothing
                Session("TaskIDStoCopy") = Nothing
                Me.GoBack()
            End If
        Else
            Session("TaskIDStoCopy") = Nothing
            Session("ParentTask") = Nothing
            Me.GoBack()
        End If
    End Sub

    ''' <summary>
    ''' Called after Save and Close. With no copy in progress, or with the queue already empty, the
    ''' parent-task session key is cleared and the page returns. If the copy stored an exception in
    ''' session, that exception is copied under "_exc" for the error page before redirecting there.
    ''' Otherwise the next queued task is taken up.
    ''' </summary>
    Private Sub checkWhenCopyingTasks()
        If Session("TaskIDStoCopy") IsNot Nothing Then
            If CType(Session("TaskIDStoCopy"), CopyTasksHelper).TaskIDS.Count = 0 Then
                Session("ParentTask") = Nothing
                If Session("copyTasksException") Is Nothing Then
                    Me.GoBack()
                Else
                    Session("_exc") = Session("copyTasksException")
                    Response.Redirect("ErrorPage.aspx?id=3")
                End If
            Else
                bindCopiedTasks()
            End If
        Else
            Session("ParentTask") = Nothing
            GoBack()
        End If
    End Sub

    ''' <summary>
    ''' Sets _taskPageMode. On a postback it comes from the taskType drop-down in both modes. On a
    ''' first load in edit mode it comes from the stored task, and in add mode from the pgtype query
    ''' value, which defaults to "task". An unknown pgtype leaves _taskPageMode unchanged.
    ''' </summary>
    Private Sub readPageMode()
        Dim ptype As String = Request("pgtype")
        If ptype Is Nothing Then ptype = "task"

        If PageMode = ObjectCardPageMode.Edit Then
            If IsPostBack Then
                Select Case taskType.SelectedValue
                    Case CInt(Task.TaskTypeEnum.Bug)
                        _taskPageMode = Task.TaskTypeEnum.Bug
                    Case CInt(Task.TaskTypeEnum.Request)
                        _taskPageMode = Task.TaskTypeEnum.Request
                    Case Else
                        _taskPageMode = Task.TaskTypeEnum.Task
                End Select
            Else
                If CurrentTask IsNot Nothing Then
                    _taskPageMode = CurrentTask.TaskType
                Else
                    _taskPageMode = Task.TaskTypeEnum.Task
                End If
            End If
        Else
            If IsPostBack Then
                Dim ptmp As String = taskType.SelectedValue
                Select Case ptmp
                    Case CInt(Task.TaskTypeEnum.Bug)
                        _taskPageMode = Task.TaskTypeEnum.Bug
                    Case CInt(Task.TaskTypeEnum.Request)
                        _taskPageMode = Task.TaskTypeEnum.Request
                    Case Else
                        _taskPageMode = Task.TaskTypeEnum.Task
                End Select
            Else
                Select Case ptype
                    Case "bug"
                        _taskPageMode = Task.TaskTypeEnum.Bug
                    Case "request"
                        _taskPageMode = Task.TaskTypeEnum.Request
                    Case "task"
                        _taskPageMode = Task.TaskTypeEnum.Task
                    Case Else
                End Select
            End If
        End If

        ' SetVisibleForm sets pgTitle.Text, so it must run before the browser title is built from
        ' that text on the next line.
        SetVisibleForm()
        mainPageTitle.InnerText = pgTitle.Text & " Details | ZalteRex .NET"
    End Sub


#End Region

#Region " Page Level Events "


    ''' <summary>
    ''' Create must come first, because Entity, objectId and CurrentTask in edit mode all depend on
    ''' it. On a first load this method also sets up the previous and next links from a session list
    ''' of task IDs stored under "TaskIDs" plus the parentID value. When no such list exists, an
    ''' empty PageIterator is stored instead.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Create(TaskService.Mapper)
        custFields.InitCtrl(Entity.EntityEnum.Task, objectId)
        If Not IsPostBack Then
            If Request("parentID") IsNot Nothing Then
                If Session("TaskIDs" & Request("parentID")) Is Nothing Then
                    Session("pageit") = New PageIterator

                Else
                    Session("pageit") = CType(PageIterator.GetPageList(IteratedPage.PageTypeEnum.Task, Session("TaskIDs" & Request("parentID"))), PageIterator)
                End If
            End If
            InitObjectCardIterator(IteratedPage.PageTypeEnum.Task, New HyperLink() {topButtons.PrevHL, bottomButtons.PrevHL}, New HyperLink() {topButtons.NextHL, bottomButtons.NextHL})
        End If
        Uploader.Enabled = True
        If Request("subtaskid") IsNot Nothing Then
            _addTaskMode = AddTaskModeEnum.NewSubtask
        Else
            _addTaskMode = AddTaskModeEnum.NewTask
        End If

        ' Must run before Bind, because the status query in Page_ObjectCardCommandCreated and the
        ' default status codes both read _taskPageMode.
        readPageMode()

        If Not IsPostBack Then
            If _addTaskMode = AddTaskModeEnum.NewSubtask Then
                ' The sign of subtaskid carries the meaning. A positive value is a project id for
                ' a new top-level task. A negative value is a parent task id, negated. Example:
                ' subtaskid=-42 loads task 42 and takes its project and its id as the new task's
                ' parent.
                Dim projectID As Integer = CInt(Request("subtaskid"))
                If projectID > 0 Then
                    CurrentTask.ProjectID = projectID
                Else
                    Dim parentTaskEntity As Task = CType(TaskService.Mapper.Find(-projectID), Task)
                    CurrentTask.ProjectID = parentTaskEntity.ProjectID
                    CurrentTask.ParentID = parentTaskEntity.TaskID
                End If
            End If

            ' Bind may decide the record belongs to a completed project or parent; in that case
            ' tblCompleted is visible and the form below is hidden instead of filled.
            Me.Bind()

            If Me.tblCompleted.Visible Then
                Me.taskDetailsTable.Visible = False
            ElseIf Me.PageMode = ObjectCardPageMode.Edit Then
                'We have to call databind to actually bind the dptype to the getDef()...
                Me.DataBind()

                If Not IsPostBack Then
                    ' Puts an "Unspecified" entry with value -1 at the top of the bug type list,
                    ' matching the -1 that SaveObject stores for non-bug records.
                    Me.bugType.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Unspecified", (-1).ToString()))
                End If

                Me.projectList.SelectedValue = CurrentTask.ProjectID
                Me.parentTask.SelectedValue = CurrentTask.ParentID
                Me.priorityList.SelectedValue = CurrentTask.Priority
                Me.catList.SelectedValue = CurrentTask.CategoryID
                Me.statusList.SelectedValue = CurrentTask.Status
                ' A bug type of 0 is treated as unspecified. A -1 value is not selected, so the
                ' list shows its first entry, "Unspecified".
                If CurrentTask.BugType = 0 Then CurrentTask.BugType = -1 '-1 for unspecified
                If CurrentTask.BugType <> -1 Then
                    Me.bugType.SelectedValue = CurrentTask.BugType
                End If
                Me.taskType.SelectedValue = CInt(CurrentTask.TaskType)
                Me.chkBillable.Checked = CurrentTask.Billable
                ' A billing type of None leaves both radio buttons unchecked.
                Select Case CurrentTask.BillingType
                    Case Task.BillingTypeEnum.FixedCost : Me.rbtnFixed.Checked = True
                    Case Task.BillingTypeEnum.HourlyRate : Me.rbtnHourly.Checked = True
                End Select
                Tools.SetDecimal(CurrentTask.Amount, Me.Amount)
            Else
                ' Add mode: the project list is filled from the TT_Projects rows that Bind merged
                ' into taskSchema.
                Me.custFields.DataBind()

                With Me.projectList
                    For Each MyProj As TaskSchema.TT_ProjectsRow In Me.taskSchema.TT_Projects
                        Me.projectList.Items.Add(New ListItem(MyProj.Name, MyProj.ProjectID))
                    Next
                End With

                ' For a subtask, the project and parent come from the query string, and the
                ' category, status, priority and bug type lists are filled by hand from the merged
                ' typed tables.
                If _addTaskMode = AddTaskModeEnum.NewSubtask Then
                    Me.projectList.SelectedValue = CurrentTask.ProjectID

                    If CurrentTask.ParentID > 0 Then
                        Dim pid As Integer = CurrentTask.ParentID
                        Me.parentTask.SelectedValue = pid
                    End If

                    For Each MyCat As TaskSchema.TT_CategoriesRow In Me.taskSchema.TT_Categories
                        Me.catList.Items.Add(New ListItem(MyCat.Name, MyCat.CategoryID))
                    Next

                    ' Clearing the cached view makes Statuses reload for the current record type
                    ' before the status list is filled.
                    _statuses = Nothing
                    For Each MyStatus As DataRowView In Me.Statuses
                        Me.statusList.Items.Add(New ListItem(CStr(MyStatus.Item("StatusName")), CStr(MyStatus.Item("Number"))))
                    Next

                    For Each MyPriority As TaskSchema.DD_PrioritiesRow In Me.taskSchema.DD_Priorities
                        Me.priorityList.Items.Add(New ListItem(MyPriority.Name, MyPriority.Number))
                    Next

                    For Each MyBugType As TaskSchema.DD_BugTypesRow In Me.taskSchema.DD_BugTypes
                        Me.bugType.Items.Add(New ListItem(MyBugType.Name, MyBugType.Number))
                    Next
                    If Not IsPostBack Then
                        Me.dgAss.DataBind()
                        ensureTaskStatusAndPriority()
                    End If
                End If

                ' A new record starts at 0 percent progress with today's date as its start.
                Me.taskProgress.Text = "0"
                Me.startDate.Date = Now.Date
                If CurrentTask.CategoryID > 0 Then
                    Me.catList.SelectedValue = CurrentTask.CategoryID
                Else
                    SetDefaultCategory()
                End If
                ' A status is selected only once a real project is known, because without one the
                ' status list holds just the placeholder entry.
                If (SelectedProject IsNot Nothing) AndAlso SelectedProject.ProjectID > 0 Then
                    Me.statusList.SelectedValue = CInt(CurrentTask.Status)
                End If
                If CurrentTask.Priority > 0 Then Me.priorityList.SelectedValue = CurrentTask.Priority
                If CurrentTask.TaskType = Task.TaskTypeEnum.Bug And Not CurrentTask.BugType = -1 Then Me.bugType.SelectedValue = CurrentTask.BugType

                ' Keeps the type drop-down in step with the mode read from the query string, so
                ' the next postback reads the same type back.
                Me.taskType.SelectedValue = CType(Me._taskPageMode, Integer)
                If Me._addTaskMode = TaskDetails.AddTaskModeEnum.NewTask Then
                    Me.ensureTaskStatusAndPriority()
                End If
            End If
        End If

        ' The uploader calls these delegates later to learn whether a parent task exists and which
        ' object to attach to.
        Uploader.GetParent = AddressOf GetPageType
        Uploader.GetAttachParent = AddressOf GetAttachParent
        If AttachmentsAllowed Then
            Uploader.ShowDisabledNotice = False
            ' Lists the attachments already stored on the task; in add mode these come from the
            ' new, unsaved Task.
            Uploader.Populate(CurrentTask.Attachments)
        Else
            Uploader.ShowDisabledNotice = True
        End If

        ' Both menus get the same client-side confirmation on Delete, using a text from the
        ' resource manager, so canceling the dialog stops the postback.
        topButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('" & RM.GetResourceString("mes10") & "')")
        bottomButtons.AddButtonClickScript(ObjectCardMenu.ButtonType.Delete, "return confirm('" & RM.GetResourceString("mes10") & "')")

        CheckPermissions()

        If CurrentUser.UserOptions.ShowWflHistory Then
            BindWflHistory()
        Else
            wflHistory.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Maps the record type to a permission object type; for any other type, obtype keeps its
    ''' default value. Delete is enabled only in edit mode, and additionally needs the project
    ''' delete right when a project is known. Saving always needs a selected project. Example: add
    ''' mode with no project chosen leaves enableSave True, but the menus still get False.
    ''' </summary>
    Private Sub CheckPermissions()
        Dim obtype As ObjectTypeEnum
        Select Case _taskPageMode
            Case Task.TaskTypeEnum.Task
                obtype = ObjectTypeEnum.Task
            Case Task.TaskTypeEnum.Bug
                obtype = ObjectTypeEnum.Bug
            Case Task.TaskTypeEnum.Request
                obtype = ObjectTypeEnum.Request
        End Select
        Dim enableDelete As Boolean = PageMode = ObjectCardPageMode.Edit
        If SelectedProject IsNot Nothing Then
            enableDelete = enableDelete And PermissionService.ProjectCanDeleteRight(CurrentUser, obtype, SelectedProject, CurrentTask)
        End If
        topButtons.ButtonEnabled(ObjectCardMenu.ButtonType.Delete) = enableDelete
        bottomButtons.ButtonEnabled(ObjectCardMenu.ButtonType.Delete) = enableDelete
        Dim enableSave As Boolean = True
        If SelectedProject IsNot Nothing Then
            If PageMode = ObjectCardPageMode.Add Then
                enableSave = PermissionService.ProjectCanCreateRight(CurrentUser, obtype, SelectedProject)
            ElseIf PageMode = ObjectCardPageMode.Edit Then
                enableSave = PermissionService.ProjectCanEditRight(CurrentUser, obtype, SelectedProject, CurrentTask)
            End If
        End If
        topButtons.SetSavingEnabled(enableSave And SelectedProject IsNot Nothing)
        bottomButtons.SetSavingEnabled(enableSave And SelectedProject IsNot Nothing)
        ' For a saved record, the type can only be changed by a user who may save it.
        If CurrentTask.TaskID > 0 Then taskType.Enabled = enableSave

    End Sub

    ''' <summary>
    ''' Makes every optional field visible first and then hides the bug type fields for tasks and
    ''' requests, so switching types never leaves a field hidden from an earlier pass. For an
    ''' unknown type the title and info text are left as they were.
    ''' </summary>
    Private Sub SetVisibleForm()
        Me.elementBugType.Visible = True
        Me.elementBugTypeTitle.Visible = True

        Me.elementCategory.Visible = True
        Me.elementCategoryTitle.Visible = True

        Me.elementEndDate.Visible = True
        Me.elementEndDateTitle.Visible = True

        Me.elementEstDur.Visible = True
        Me.elementEstDurTitle.Visible = True

        Me.elementParent.Visible = True
        Me.elementParentTitle.Visible = True

        Me.elementProgress.Visible = True
        Me.elementProgressTitle.Visible = True

        Me.elementStartDate.Visible = True
        Me.elementStartDateTitle.Visible = True

        Select Case _taskPageMode
            Case Task.TaskTypeEnum.Task
                pgTitle.Text = "{TASKDETAILS_TITLE}"
                infoMsg.Text = "{TASK_INFO_MSG}"
                Me.elementBugType.Visible = False
                Me.elementBugTypeTitle.Visible = False

            Case Task.TaskTypeEnum.Bug
                pgTitle.Text = "{BUGDETAILS_TITLE}"
                infoMsg.Text = "{BUG_INFO_MSG}"

            Case Task.TaskTypeEnum.Request
                pgTitle.Text = "{REQDETAILS_TITLE}"
                infoMsg.Text = "{REQ_INFO_MSG}"
                Me.elementBugType.Visible = False
                Me.elementBugTypeTitle.Visible = False

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' In add mode with a project chosen, bugs and requests preselect the project's default
    ''' category for their type; tasks keep whatever is selected.
    ''' </summary>
    Private Sub SetDefaultCategory()
        If PageMode = ObjectCardPageMode.Add AndAlso Not SelectedProject Is Nothing Then
            Select Case _taskPageMode
                Case Task.TaskTypeEnum.Bug
                    catList.SelectedValue = SelectedProject.BugCategoryID
                Case Task.TaskTypeEnum.Request
                    catList.SelectedValue = SelectedProject.ReqCategoryID
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Points the workflow history grid at the current task and rebinds it; callers check the
    ''' user's ShowWflHistory option first.
    ''' </summary>
    Private Sub BindWflHistory()
        If CurrentTask IsNot Nothing Then
            wflHistory.Visible = True
            wflHistory.ParentObject = Me.CurrentTask
            wflHistory.BindGrid()
        End If
    End Sub

    'merge project members in allowed assignee list into schema object

    Private Sub MergeAssignees()
        ' The project comes from the drop-down on postback and from the task on first load. IIf
        ' evaluates both arguments either way.
        Dim MembersDS As DataTable = ProjectService.Mapper.RequestProjectMemberList(CInt(IIf(IsPostBack, projectList.SelectedValue, CurrentTask.ProjectID)))
        MembersDS.TableName = "TT_Users"
        Dim UserExp As String = String.Empty
        For Each drow As DataRow In MembersDS.Rows
            ' Each member's Security XML is parsed into a PermissionSet. The permission name is
            ' built from the enum name, for example "ViewOwnBugs" when the type is Bug. Members
            ' without it are collected for exclusion. Example: users 4 and 9 lacking it give
            ' ",4,9" and the filter "UserID not in (4,9)".
            If Not PermissionSet.FromXml(drow.Item("Security")).GetPermission("ViewOwn" & _taskPageMode.ToString & "s") Then
                UserExp &= "," & drow.Item("UserID")
            End If
        Next

        Dim Enf As Boolean = taskSchema.EnforceConstraints
        ' Constraints are off while the user table is cleared and refilled, then restored to their
        ' previous setting rather than forced on.
        taskSchema.EnforceConstraints = False
        taskSchema.TT_Users.Clear()
        taskSchema.Merge(MembersDS)
        ' The leading comma is stripped by Substring(1). The length check keeps an empty exclusion
        ' list from producing "in ()".
        If UserExp.Length > 1 Then
            taskSchema.TT_Users.DefaultView.RowFilter = String.Format("UserID not in ({0})", UserExp.Substring(1))
        End If
        taskSchema.EnforceConstraints = Enf
    End Sub


    ''' <summary>
    ''' Fills the parent list with the project's tasks. It then keeps only the tasks the user may
    ''' see, plus, in edit mode, the current task and its whole ancestor chain, so the current
    ''' parent stays selectable even when it is missing from the authorized lists. Finally, in edit
    ''' mode, it removes the current task and its descendants.
    ''' </summary>
    Private Sub populateParentTaskList()
        If SelectedProject IsNot Nothing Then
            parentTask.Items.Clear()
            Tools.PopulateTaskList(SelectedProject, parentTask.Items, True, "", Nothing, True, CurrentUser.UserOptions.ShowCompletedTasks)

            Try
                Dim arrTaskUserCanAccess As ArrayList = New ArrayList()
                If PageMode = ObjectCardPageMode.Edit Then
                    arrTaskUserCanAccess.Add(CurrentTask.ID)
                    Dim ancestorTask As Task = CurrentTask
                    Do
                        arrTaskUserCanAccess.Add(ancestorTask.ID)
                        ancestorTask = ancestorTask.ParentTask
                    Loop Until ancestorTask Is Nothing
                End If
                Dim listTemp As ArrayList = New ArrayList()
                listTemp.AddRange(PermissionService.GetAuthorizedBugList(CurrentUser, SelectedProject.ProjectID))
                listTemp.AddRange(PermissionService.GetAuthorizedRequestList(CurrentUser, SelectedProject.ProjectID))
                listTemp.AddRange(PermissionService.GetAuthorizedTaskList(CurrentUser, SelectedProject.ProjectID))
                ' ToArray with GetType(Integer) needs every collected ID to be an Integer; any
                ' other element type raises an InvalidCastException.
                Dim myListAuthorizedTask As Integer() = CType(listTemp.ToArray(GetType(Integer)), Integer())
                Dim authorizedTaskId As Integer
                For Each authorizedTaskId In myListAuthorizedTask
                    arrTaskUserCanAccess.Add(authorizedTaskId)
                Next
                ' If any step in this block throws, the error is passed on to the caller.
                RemoveTaskUserNotAccess(arrTaskUserCanAccess, Me.parentTask.Items)
            Catch
                Throw
            End Try
            ' Runs after the access filter, so a task can never be offered as its own parent or as
            ' the child of one of its own subtasks.
            If PageMode = ObjectCardPageMode.Edit Then recursiveRemoveShit(CurrentTask.TaskID, CurrentTask.Tasks)
        End If
    End Sub

    ''' <summary>
    ''' Walks backwards so that RemoveAt does not shift the items still to be visited. Each item
    ''' value is parsed as an Integer and looked up in the allowed list; any item not found is
    ''' removed.
    ''' </summary>
    Private Sub RemoveTaskUserNotAccess(ByVal arrTaskIds As ArrayList, ByVal listCollection As ListItemCollection)
        Dim i As Integer
        For i = listCollection.Count - 1 To 0 Step -1
            If arrTaskIds.IndexOf(Integer.Parse(listCollection(i).Value)) < 0 Then
                listCollection.RemoveAt(i)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears only the title and description text, leaving project, parent and the other selections
    ''' in place for Save and Add.
    ''' </summary>
    Private Sub clearFields()
        taskTitle.Text = ""
        description.Text = ""
    End Sub

    ''' <summary>
    ''' Default status code per record type. These are the same codes that
    ''' ensureTaskStatusAndPriority selects.
    ''' </summary>
    Private Function GetDefaultStatus() As Integer
        Select Case _taskPageMode
            Case Task.TaskTypeEnum.Task
                Return 5
            Case Task.TaskTypeEnum.Bug
                Return 1
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Status code that CurrentTask and SaveObject treat specially depending on whether the task
    ''' has assignees. For the Task type it equals the default code.
    ''' </summary>
    Private Function GetUnallowedStatus() As Integer
        Select Case _taskPageMode
            Case Task.TaskTypeEnum.Task
                Return 5
            Case Task.TaskTypeEnum.Bug
                Return 4
            Case Else
                Return 2
        End Select
    End Function

    ''' <summary>
    ''' The base Bind loads the card data first. The record is hidden behind the completed notice
    ''' when its project, or its parent task, is treated as completed and the user's options hide
    ''' completed items. Otherwise the six tables are renamed in the order the base returns them, so
    ''' Merge matches them to the typed tables by name.
    ''' </summary>
    Overrides Sub Bind()
        MyBase.Bind()

        ' ProjectID and ParentID are Integers used as Booleans here. AndAlso stops on a zero id,
        ' so Project or ParentTask is never read for a record without one.
        If CurrentTask.ProjectID AndAlso CurrentTask.Project.ProjectStatus.TreatAsCompleted AndAlso Not CurrentUser.UserOptions.ShowCompletedPjs Then
            Me.tblCompleted.Visible = True
            Me.completeReason.Text = "{COMPLETED_PROJECT}"
        ElseIf CurrentTask.ParentID AndAlso CurrentTask.ParentTask.TaskStatus.TreatAsCompleted AndAlso Not CurrentUser.UserOptions.ShowCompletedTasks Then
            Me.tblCompleted.Visible = True
            Me.completeReason.Text = "{PARENT_COMPLETED}"
        Else
            Me.tblCompleted.EnableViewState = True
            Me.tblCompleted.Visible = False

            With objectCard
                .Tables(0).TableName = "vwTasks"
                .Tables(1).TableName = "TT_Categories"
                .Tables(2).TableName = "TT_Projects"
                .Tables(3).TableName = "DD_Statuses"
                .Tables(4).TableName = "DD_Priorities"
                .Tables(5).TableName = "DD_BugTypes"
            End With

            ' Project members are merged before the card data, and are filtered to those allowed
            ' to view records of this type.
            MergeAssignees()

            ' Setting EnforceConstraints back to True validates the merged rows and raises a
            ' ConstraintException if they break the schema's constraints.
            Me.taskSchema.EnforceConstraints = False
            Me.taskSchema.Merge(objectCard)
            Me.taskSchema.EnforceConstraints = True

            populateParentTaskList()

            If Not IsPostBack Then
                ' Only a new top-level task starts without a project, so only then do the lists
                ' get a leading "{SELECT_PROJECT}" entry with value "0".
                If PageMode = ObjectCardPageMode.Add And _addTaskMode = AddTaskModeEnum.NewTask Then
                    Me.projectList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                    Me.catList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                    Me.parentTask.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                    Me.statusList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                    Me.priorityList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                    Me.bugType.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                End If
            Else
                If PageMode = ObjectCardPageMode.Add Then
                    ' After a project has been chosen on a postback, the "0" placeholder is
                    ' dropped from the project list, so it cannot be picked again.
                    If Me.projectList.SelectedValue <> "0" Then
                        If Me.projectList.Items(0).Value = "0" Then
                            Me.projectList.Items.RemoveAt(0)
                        End If
                    End If
                End If

                If PageMode = ObjectCardPageMode.Add Then
                    ' The status list gets its placeholder again on every add-mode postback.
                    Me.statusList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Supplies the SQL text and parameters when the base class builds the command for a lookup
    ''' field. In edit mode the stored task is loaded fresh by objectId. Categories follow the
    ''' project drop-down on postback. Projects are limited to the user's authorized list. Statuses
    ''' follow _taskPageMode, and any other type leaves the Status command text unchanged.
    ''' </summary>
    Private Sub Page_ObjectCardCommandCreated(ByVal sender As Object, ByVal e As ObjectCardCommandCreatedEventArgs) Handles Me.ObjectCardCommandCreated
        Dim lTask As Task
        If (PageMode = ObjectCardPageMode.Edit And objectId <> 0) Then
            lTask = TaskService.Mapper.Find(objectId)
        Else
            lTask = CurrentTask
        End If
        Select Case e.Source.FieldName
            Case "CategoryID"
                e.CommandText = "SELECT cat.CategoryID, cat.ProjectID, cat.Name FROM TT_Categories AS cat WHERE cat.ProjectID = ?"
                If IsPostBack Then
                    e.Parameters = New Object() {projectList.SelectedValue}
                Else
                    e.Parameters = New Object() {lTask.ProjectID}
                End If
            Case "ProjectID"
                e.CommandText = "SELECT ProjectID, Name FROM TT_Projects WHERE ProjectID IN ? ORDER BY Name"
                e.Parameters = New Object() {PermissionService.GetAuthorizedProjectList(CurrentUser)}
            Case "Status"
                Select Case _taskPageMode
                    Case Task.TaskTypeEnum.Bug
                        e.CommandText = "SELECT * FROM DD_Statuses WHERE StatusType = 'Bug'"
                    Case Task.TaskTypeEnum.Request
                        e.CommandText = "SELECT * FROM DD_Statuses WHERE StatusType = 'Request'"
                    Case Task.TaskTypeEnum.Task
                        e.CommandText = "SELECT * FROM DD_Statuses WHERE StatusType = 'Task'"
                End Select
            Case "Priority"
                e.CommandText = "SELECT * FROM DD_Priorities"
        End Select
    End Sub

    ''' <summary>
    ''' Reloads all data for the new project, then rebinds each dependent list before applying the
    ''' default category and the default status and priority. The "Unspecified" bug type is inserted
    ''' last, because DataBind replaces the list's items.
    ''' </summary>
    Private Sub projectList_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles projectList.SelectedIndexChanged
        Bind()
        Me.catList.DataBind()
        Me.statusList.DataBind()
        Me.priorityList.DataBind()
        Me.bugType.DataBind()
        Me.dgAss.DataBind()
        SetDefaultCategory()
        populateParentTaskList()

        'in case of a new task, make sure that it owns some standard status and priority!!!
        ensureTaskStatusAndPriority()
        Me.bugType.Items.Insert(0, New System.Web.UI.WebControls.ListItem("Unspecified", (-1).ToString()))
    End Sub

    ''' <summary>
    ''' When a reference table is refreshed, the matching typed table is cleared so the new rows
    ''' replace the old ones rather than adding to them. A table with any other name is merged
    ''' without clearing. Constraints are switched back on afterward.
    ''' </summary>
    Private Sub Page_AfterReferenceUpdate(ByVal sender As Object, ByVal e As ReferenceUpdateEventArgs) Handles Me.AfterReferenceUpdate
        With Me.taskSchema
            .EnforceConstraints = False
            Select Case e.DataTable.TableName.ToLower
                Case "tt_categories"
                    Me.taskSchema.TT_Categories.Clear()

                Case "dd_statuses"
                    Me.taskSchema.DD_Statuses.Clear()

                Case "dd_priorities"
                    Me.taskSchema.DD_Priorities.Clear()

                Case "dd_bugtypes"
                    Me.taskSchema.DD_BugTypes.Clear()

            End Select
            Me.taskSchema.Merge(e.DataTable)
            Me.taskSchema.EnforceConstraints = True
        End With
    End Sub

    ''' <summary>
    ''' Runs on every request after the event handlers. The bug type list is enabled only for bugs.
    ''' In add mode the Apply and Delete buttons and the message board link are hidden; in edit mode
    ''' Save and Add is hidden.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender
        Dim msgboard As String = String.Empty
        Select Case CInt(taskType.SelectedValue)
            Case Task.TaskTypeEnum.Task, Task.TaskTypeEnum.Request
                bugType.Enabled = False
            Case Task.TaskTypeEnum.Bug
                bugType.Enabled = True
        End Select

        Select Case PageMode
            Case ObjectCardPageMode.Add
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Apply) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.Delete) = False
                Me.viewMsgBoard.NavigateUrl = ""
                Me.viewMsgBoard.Visible = False
                Me.taskIDLbl.Visible = False
            Case ObjectCardPageMode.Edit
                ' The link's second argument is always the numeric value of TaskTypeEnum.Task,
                ' whatever the record's own type is.
                Me.viewMsgBoard.NavigateUrl = String.Format("javascript: OpenMsgBoard({0},{1});", CurrentTask.TaskID, Convert.ToInt32(Task.TaskTypeEnum.Task))
                Me.viewMsgBoard.Visible = True
                topButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
                bottomButtons.ButtonVisible(ObjectCardMenu.ButtonType.SaveAndAdd) = False
        End Select

        ' Billing fields and assignees need a real project. Billing is shown unless the project
        ' right check returns Denied.
        If projectList.SelectedValue.Trim <> "" And projectList.SelectedValue.Trim <> "0" Then
            Me.plAssignees.Visible = True
            Dim myProject As Project = ProjectService.Mapper.Find(projectList.SelectedValue)
            'at start you need to demand object right
            If PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, myProject) = SecurityDemandObjectResultEnum.Denied Then
                Me.tblBilling.Visible = False
            Else
                Me.tblBilling.Visible = True
                Me.chkBillable.Attributes.Add("onclick", "toggleBillingOptions()")
            End If

        Else
            Me.tblBilling.Visible = False
            Me.plAssignees.Visible = False
        End If

        Me.pageBody.Attributes.Add("onload", "toggleBillingOptions()")

        ' In edit mode the project is locked, and every save button first runs a client-side
        ' percent-complete check whose message depends on the record type.
        If PageMode = ObjectCardPageMode.Edit Then
            Me.projectList.Enabled = False
            Dim clientSideMessage As String = ""
            Select Case _taskPageMode
                Case Task.TaskTypeEnum.Bug
                    clientSideMessage = "PercentCompleteCheck_TDWithMessage('{MSG_CHANGESTATUSTOCOMPLETED_BUG}');"
                Case Task.TaskTypeEnum.Request
                    clientSideMessage = "PercentCompleteCheck_TDWithMessage('{MSG_CHANGESTATUSTOCOMPLETED_REQUEST}');"
                Case Task.TaskTypeEnum.Task
                    clientSideMessage = "PercentCompleteCheck_TDWithMessage('{MSG_CHANGESTATUSTOCOMPLETED_TASK}');"
            End Select
            Dim mt As Task = CurrentTask
            With Me.topButtons
                .AddButtonClickScript(ObjectCardMenu.ButtonType.Apply, clientSideMessage)
                .AddButtonClickScript(ObjectCardMenu.ButtonType.SaveAndAdd, clientSideMessage)
                .AddButtonClickScript(ObjectCardMenu.ButtonType.SaveAndClose, clientSideMessage)
            End With
            With Me.bottomButtons
                .AddButtonClickScript(ObjectCardMenu.ButtonType.Apply, clientSideMessage)
                .AddButtonClickScript(ObjectCardMenu.ButtonType.SaveAndAdd, clientSideMessage)
                .AddButtonClickScript(ObjectCardMenu.ButtonType.SaveAndClose, clientSideMessage)
            End With
        End If
        If SelectedProject IsNot Nothing Then
            ' The assignee panel stays visible only if it already was and the user has the
            ' project's assign right.
            plAssignees.Visible = plAssignees.Visible And PermissionService.ProjectCanAssignRight(Me.CurrentUser, SelectedProject)
        End If
        viewMsgBoard_2.NavigateUrl = viewMsgBoard.NavigateUrl
        viewMsgBoard_2.Visible = viewMsgBoard.Visible
    End Sub

    ''' <summary>
    ''' Handles both menus. The save buttons validate the description and then the whole page, and
    ''' leave early on failure, so the navigation below is skipped and the form is shown again with
    ''' its errors. After saving, the status list is rebound and set to the saved status, which
    ''' SaveObject may have changed.
    ''' </summary>
    Private Sub topButtons_ButtonClicked(ByVal sender As Object, ByVal e As ObjectCardMenu.ButtonClickedEventArgs) Handles topButtons.ButtonClicked, bottomButtons.ButtonClicked

        Select Case e.Button
            Case ObjectCardMenu.ButtonType.SaveAndClose, ObjectCardMenu.ButtonType.Apply, ObjectCardMenu.ButtonType.SaveAndAdd
                Me.customValidator_Description.Validate()
                If Not customValidator_Description.IsValid Then Exit Sub

                Me.Validate()
                If Not Page.IsValid Then Exit Sub

                SaveObject()
                statusList.DataBind()
                statusList.SelectedValue = CInt(CurrentTask.Status)
            Case ObjectCardMenu.ButtonType.Delete
                DeleteObject()
                ' The history entry is removed using the deleted record's id, so the back
                ' navigation does not return to it.
                Me.RemovePageFromHistory(Page.Request.Url.AbsolutePath, New String() {"id=" & CurrentTask.TaskID})
        End Select

        ' On Cancel the uploader's temporary files are deleted. In "folder" upload mode, the
        ' uploaded file names are still recorded as attachments of the current task.
        If e.Button = ObjectCardMenu.ButtonType.Cancel Then
            Dim ObjAtt As Attachment
            For Each u As UploadedFile In Me.Uploader.Files
                If u.TempFileName <> "" Then u.RemoveTemporaryFile(u.TempFileName)
            Next
            ' The collection starts empty, so the file-name check only drops repeats within this
            ' batch. Example: two uploads both named a.txt add one attachment.
            Dim attColAtt As AttachmentCollection = New AttachmentCollection(0, Attachment.ParentTypeEnum.Task)
            If ZalteRex.Common.Configuration.UploadMode = "folder" Then

                If CurrentTask IsNot Nothing Then
                    For Each u As UploadedFile In Me.Uploader.Files
                        If attColAtt.GetAttachByFileName(u.FileName) Is Nothing Then
                            ObjAtt = New Attachment : With ObjAtt
                                .FileName = u.FileName
                                .ParentID = CurrentTask.TaskID
                                .ParType = Attachment.ParentTypeEnum.Task
                                .Size = u.Size
                                .Type = u.ContentType
                            End With
                            attColAtt.Add(ObjAtt)
                        End If
                    Next
                End If
                AttachmentService.SaveAttachments(attColAtt, CurrentTask, CurrentUser)
            End If
        End If

        Select Case e.Button
            Case ObjectCardMenu.ButtonType.Cancel, ObjectCardMenu.ButtonType.Delete
                Me.GoBack()
            Case ObjectCardMenu.ButtonType.SaveAndClose
                If Page.IsValid Then
                    checkWhenCopyingTasks()
                    Me.GoBack()
                End If
            Case ObjectCardMenu.ButtonType.SaveAndAdd
                Uploader.Clear()
                Me.clearFields()
                Dim parID As String = parentTask.SelectedValue
                populateParentTaskList()
                Try
                    ' If the previous parent is no longer listed, FindByValue returns Nothing, and
                    ' IndexOf then gives -1, which clears the selection.
                    parentTask.SelectedIndex = parentTask.Items.IndexOf(parentTask.Items.FindByValue(parID))
                Catch
                End Try

            Case ObjectCardMenu.ButtonType.Apply
                ' Apply reloads the page on the saved record's id, so edit mode and the record's
                ' stored values are read again.
                Me.ReloadPage("?id=" & CurrentTask.TaskID)
                BindWflHistory()
        End Select

    End Sub

    ''' <summary>
    ''' In edit mode a clone of the task is taken before any change, so ProcessEditTask can compare
    ''' the old and new values. In add mode TaskID is reset to 0 and _entity is pointed at the new
    ''' task, so the base save writes that object.
    ''' </summary>
    Protected Overrides Sub SaveObject()

        Dim oldTask As Task = Nothing
        If PageMode = ObjectCardPageMode.Edit Then oldTask = CurrentTask.Clone
        With CurrentTask
            .ProjectID = CInt(Me.projectList.SelectedValue)
            If PageMode = ObjectCardPageMode.Add Then
                .TaskID = 0
                _entity = CurrentTask
                .CategoryID = CInt(Me.catList.SelectedValue)
            Else
                .CategoryID = CInt(Me.catList.SelectedValue)
            End If
            ' Assignees are rebuilt entirely from the grid's checked rows, so an unchecked user is
            ' removed.
            .Assignees.Clear()
            Dim iAssigneeIDList() As Integer = getAssigneeIDList()
            For i As Integer = 0 To CInt(UBound(iAssigneeIDList))
                .Assignees.Add(UserService.Mapper.Find(iAssigneeIDList(i)))
            Next

            .TaskType = CInt(Me.taskType.SelectedValue)
            ' Non-bug records always store -1 as their bug type.
            If .TaskType <> Task.TaskTypeEnum.Bug Then
                .BugType = -1
            Else
                .BugType = CInt(Me.bugType.SelectedValue)
            End If

            .Description = description.Text.Trim()
            If endDate.Date = "" Then
                .EstCompletionDate = Nothing
            Else
                .EstCompletionDate = Convert.ToDateTime(endDate.Date)
            End If
            If estDuration.Text.Trim = "" Then
                ' The existing comment labels this value as SQL null; the constructed Decimal
                ' equals Decimal.MinValue.
                .EstDuration = New Decimal(-1, -1, -1, True, 0) 'SqlDecimalNull
            Else
                .EstDuration = Decimal.Parse(estDuration.Text.Trim())
            End If
            .ParentID = CInt(Me.parentTask.SelectedValue)
            ' Integer.Parse throws on empty or non-numeric progress text, so the field needs a
            ' value before saving.
            .PercentCompleted = Integer.Parse(taskProgress.Text)
            .Priority = CInt(Me.priorityList.SelectedValue)
            If startDate.Date = "" Then
                .StartDate = Nothing
            Else
                .StartDate = Convert.ToDateTime(startDate.Date)
            End If

            ' Applies the status and assignee rule. Example for a bug, where the unallowed code is
            ' 4 and the default is 1. Without assignees: choosing 4 when the task is already 4
            ' resets it to 1; choosing 4 from another status leaves it unchanged; choosing 3
            ' stores 3. With assignees: choosing 1 stores 4, and any other choice is stored as is.
            Dim vis As Integer = GetUnallowedStatus()
            If CurrentTask.Assignees.Count = 0 Then
                If CDbl(statusList.SelectedValue) = vis Then
                    If CurrentTask.Status <> vis Then 'just don't change status
                    Else
                        CurrentTask.Status = GetDefaultStatus()
                    End If
                Else
                    CurrentTask.Status = CInt(statusList.SelectedValue)
                End If
            End If
            If CurrentTask.Assignees.Count > 0 Then
                ' Reading Statuses here may load the status view on demand before its filter is
                ' cleared.
                Statuses.RowFilter = ""
                If CDbl(statusList.SelectedValue) = GetDefaultStatus() Then
                    CurrentTask.Status = vis
                Else
                    CurrentTask.Status = CInt(statusList.SelectedValue)
                End If
            End If
            .Title = Me.taskTitle.Text.Trim()

            'This code should handle the overall permission check...
            If PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Project, .Project) = SecurityDemandObjectResultEnum.Edit Then
                'We'll have to check each on the UI. It gets ugly...
                .Billable = Me.chkBillable.Checked
                ' Billing is taken from the form only with edit right on the project. Without it,
                ' add mode gets billable hourly billing at the user's own rate, and edit mode
                ' keeps the stored billing values.
                If Me.rbtnFixed.Checked Then
                    .BillingType = Task.BillingTypeEnum.FixedCost
                ElseIf Me.rbtnHourly.Checked Or .BillingType = Task.BillingTypeEnum.None Then
                    .BillingType = Task.BillingTypeEnum.HourlyRate
                End If
                .Amount = Convert.ToDecimal(Me.Amount.Text)
            ElseIf PageMode = ObjectCardPageMode.Add Then
                'Overall denial for starters
                .Billable = True
                .BillingType = Task.BillingTypeEnum.HourlyRate
                .Amount = CurrentUser.HourlyRate
            End If

        End With
        Me.custFields.SaveFields(Me.Entity)
        ' Attachments and workflow history are handled after the base save, so they use
        ' CurrentTask.TaskID as it stands after the record is written.
        MyBase.SaveObject()

        Dim AttColAtt As AttachmentCollection = New AttachmentCollection(0, Attachment.ParentTypeEnum.Task)
        Dim ObjAtt As Attachment

        For Each u As UploadedFile In Me.Uploader.Files

            If AttColAtt.GetAttachByFileName(u.FileName) Is Nothing Then
                ObjAtt = New Attachment : With ObjAtt
                    ' In "db" mode the file contents are read into the attachment; otherwise only
                    ' the temporary file name is passed on for the service to store.
                    If ZalteRex.Common.Configuration.UploadMode = "db" Then
                        Attachment.ReadFile(u.Contents, ObjAtt)
                    Else
                        .TempFileName = u.TempFileName
                    End If

                    .FileName = u.FileName
                    .ParentID = CurrentTask.TaskID
                    .ParType = Attachment.ParentTypeEnum.Task
                    .Size = u.Size
                    .Type = u.ContentType
                End With
                AttColAtt.Add(ObjAtt)
            End If
        Next
        AttachmentService.SaveAttachments(AttColAtt, CurrentTask, CurrentUser)

        If CurrentUser.UserOptions.ShowWflHistory Then
            wflHistory.ParentObject = Me.CurrentTask
            wflHistory.BindGrid()
        End If
        Select Case PageMode
            Case ObjectCardPageMode.Add
                TaskService.ProcessNewTask(Me.CurrentUser, Me.CurrentTask)
            Case ObjectCardPageMode.Edit
                ' ProcessEditTask receives the pre-save clone and the updated task, plus whether
                ' the hidden doSaveStatus field holds "true".
                TaskService.ProcessEditTask(Me.CurrentUser, oldTask, Me.CurrentTask, (doSaveStatus.Value = "true"))
        End Select

    End Sub

    ''' <summary>
    ''' The task service processes the deletion first, while the task still exists, and then the
    ''' base class deletes the record.
    ''' </summary>
    Protected Overrides Sub DeleteObject()
        TaskService.ProcessDeleteTask(Me.CurrentUser, Me.CurrentTask)
        MyBase.DeleteObject()
    End Sub

    ''' <summary>
    ''' Only a completely empty description fails; text made only of spaces passes this check.
    ''' </summary>
    Public Sub Description_Validate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs)
        If description.Text = "" Then
            args.IsValid = False
        Else : args.IsValid = True
        End If
    End Sub

    Private Sub Uploader_AttachAdded() Handles Uploader.AttachAdded
        If Me.CurrentUser.UserOptions.ShowWflHistory Then BindWflHistory()
    End Sub

    ''' <summary>
    ''' Records in session whether the removal is allowed. In add mode it always is, since nothing
    ''' is stored yet. In edit mode it needs edit right on the task. A file name not found among the
    ''' stored attachments removes nothing, but still leaves the flag True.
    ''' </summary>
    Private Sub Uploader_RemovedItem(ByVal astrFn As String) Handles Uploader.RemovedItem
        If PageMode <> ObjectCardPageMode.Add Then
            Dim at As Attachment = CurrentTask.Attachments.GetAttachByFileName(astrFn)
            If PermissionService.DemandObjectRight(CurrentUser, ObjectTypeEnum.Task, CurrentTask) = SecurityDemandObjectResultEnum.Edit Then
                Session("CanRemove") = True
                If at IsNot Nothing Then
                    AttachmentService.RemoveAttachment(at, Me.CurrentUser)
                    If Me.CurrentUser.UserOptions.ShowWflHistory Then BindWflHistory()
                End If
            Else
                Session("CanRemove") = False
            End If
        Else
            Session("CanRemove") = True
        End If
    End Sub

    Private Sub taskType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles taskType.SelectedIndexChanged

        Select Case CInt(taskType.SelectedValue)
            Case Task.TaskTypeEnum.Task, Task.TaskTypeEnum.Request
                bugType.Enabled = False
            Case Task.TaskTypeEnum.Bug
                bugType.Enabled = True
        End Select

        ' _taskPageMode is updated before Bind, so the status command is built for the new type.
        _taskPageMode = CInt(taskType.SelectedValue)

        SetVisibleForm()

        Bind()
        ' With no project chosen in add mode, the status list holds only its placeholder.
        ' Otherwise the status view is reset and rebound, and the new type's default status is
        ' selected.
        If PageMode = ObjectCardPageMode.Add AndAlso projectList.SelectedValue = "0" Then
            Me.statusList.Items.Clear()
            Me.statusList.Items.Insert(0, New ListItem("{SELECT_PROJECT}", "0"))
            statusList.SelectedIndex = 0
        Else
            Me.Statuses = Nothing
            statusList.DataBind()
            statusList.SelectedValue = GetDefaultStatus
            ensureTaskStatusAndPriority()
        End If

        SetDefaultCategory()
        ' The assignee grid is rebound, so getAssigneeState pre-checks the right default assignee
        ' for the new type.
        Me.dgAss.DataBind()

    End Sub

    ''' <summary>
    ''' Only runs the check when both dates are filled. Both are parsed with the current culture,
    ''' and the check fails only when the start is after the end, so equal dates are valid.
    ''' </summary>
    Protected Sub customValidatorDates_Validate(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.ServerValidateEventArgs) Handles customValidatorDates.ServerValidate
        If Not endDate.Date Is Nothing And Not endDate.Date.Trim = "" And Not startDate.Date Is Nothing And Not startDate.Date.Trim = "" Then
            Dim pdStart As Date = DateTime.Parse(startDate.Date, DateTimeFormatInfo.CurrentInfo)
            Dim pdEnd As Date = DateTime.Parse(endDate.Date, DateTimeFormatInfo.CurrentInfo)
            If pdStart.CompareTo(pdEnd) > 0 Then e.IsValid = False
        End If
    End Sub

    Private Sub AssignedValidator_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles AssignedValidator.ServerValidate
        ' When status 5 is selected, at least one checked assignee is required; any other status
        ' leaves the result at its default.
        If CDbl(statusList.SelectedValue) = 5 Then
            If getAssigneeIDList().Length > 0 Then args.IsValid = True Else args.IsValid = False
        End If
    End Sub

#End Region

End Class
