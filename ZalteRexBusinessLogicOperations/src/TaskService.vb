Imports System.Data.SqlClient
Imports ZalteRex.Common.Configuration
Imports ZalteRex.DataFacade
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Templates
Imports Solvetix.Core
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping
Imports Solvetix.Business
Imports ZalteRex.Common
Imports Solvetix.QueryBuilder

''' <summary>
''' Keeps task records, their workflow history, their attachments and change notifications in step.
''' Most write paths save a task through the DACTasks mapper, then add workflow entries that
''' describe what changed, then save attachments, and finally pass before and after snapshots to
''' Link.Instance.OnChanged. Updates compare a clone taken before any property is set with the
''' edited task, so the clone must come first. Copying rebuilds selected tasks in a target project:
''' root tasks first, then their children recursively. A hashtable maps old IDs to new IDs,
''' categories are matched by name, and notification failures are collected in per-thread shared
''' fields. Grid, bug and request lists come back as DataTables from a stored procedure or the
''' mapper.
''' </summary>
Public Class TaskService
    ''' <summary>
    ''' Shared resource provider used to look up every workflow message key such as wfl_TaskNew.
    ''' </summary>
    Private Shared RM As IResourceProvider = Common.Configuration.ResourceProvider
    ''' <summary>
    ''' Set when any AddNewTask call during a copy run captured a notification exception.
    ''' ThreadStatic gives each thread its own flag, so copy runs on different threads do not share
    ''' it.
    ''' </summary>
    <System.ThreadStatic()> Private Shared IsNotificationError As Boolean
    ''' <summary>
    ''' Holds the exception captured by AddNewTask during a copy run. AddNewTask only writes it on
    ''' failure and never resets it, so once it is set it stays set until CopyTasks clears it at the
    ''' start of the next run.
    ''' </summary>
    <System.ThreadStatic()> Private Shared caughtEx As Exception

    ''' <summary>
    ''' Filter values for the task grid, passed field by field to sp_TGGetTasks by TGRequestList.
    ''' </summary>
    Public Class TaskGridFilterParams
        Public dateFrom As DateTime
        Public dateTo As DateTime
        Public projectID As Integer
        Public taskType As Char
        Public taskCategoryAbbr As String
        Public taskStatusName As String
        Public taskAssigneeID As Integer
        Public taskCustomerID As Integer
        Public showCompletedTasks As Boolean
        Public taskOwnerID As Integer

        ''' <summary>
        ''' True when any field differs from its "no filter" value. The no-filter values are 0 for
        ''' IDs, MinValue/MaxValue for the dates, empty strings, a space for taskType and True for
        ''' showCompletedTasks. A fresh instance has dateTo = MinValue and taskType = ChrW(0), so it
        ''' counts as filtered until callers set these fields. The customer and owner fields are not
        ''' checked.
        ''' </summary>
        Public ReadOnly Property Filtered() As Boolean
            Get
                Return projectID <> 0 Or dateFrom <> Date.MinValue _
                      Or dateTo <> Date.MaxValue Or taskCategoryAbbr <> "" Or taskStatusName <> "" Or taskType <> " " _
                      Or showCompletedTasks <> True Or taskAssigneeID <> 0
            End Get
        End Property

        ''' <summary>
        ''' A filtered grid is reported as non-linear when the only active filters are projectID or
        ''' showCompletedTasks. Example: projectID = 5 with every other field at its no-filter value
        ''' gives Filtered = True, but the If below sets the result to False.
        ''' </summary>
        Public ReadOnly Property IsLinearList() As Boolean
            Get
                Dim ret As Boolean = Filtered

                ' Here either MinValue or MaxValue counts as an unset date, which is looser than
                ' the check in Filtered.
                If (dateFrom = DateTime.MinValue Or dateFrom = DateTime.MaxValue) _
                And (dateTo = DateTime.MinValue Or dateTo = DateTime.MaxValue) _
                And taskCategoryAbbr = "" _
                And taskStatusName = "" _
                And taskType = " " _
                And taskAssigneeID = 0 Then
                    ret = False
                End If

                Return ret
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Never assigned, so it keeps the DateTime default (MinValue) that DT_NOTSET formats.
    ''' </summary>
    Private Shared _dtnotset As DateTime

    ''' <summary>
    ''' Looks up the registered mapper for Task on each access and casts it to DACTasks. The cast
    ''' fails if another mapper type is registered for Task.
    ''' </summary>
    Public Shared ReadOnly Property Mapper() As DACTasks
        Get
            Return CType(MapperRegistry.GetMapper(GetType(Task)), DACTasks)
        End Get
    End Property

    ''' <summary>
    ''' Maps a task type to the status used when children are completed by a cascade. Task and
    ''' Request map to Complete, Bug maps to Closed, and any other value falls through and returns
    ''' 0.
    ''' </summary>
    Shared Function GetDefaultCompletedStatus(ByVal taskType As Task.TaskTypeEnum) As Integer
        Select Case taskType
            Case Task.TaskTypeEnum.[Task]
                Return TaskStatus.DefaultStatuses.Complete
            Case Task.TaskTypeEnum.Bug
                Return TaskStatus.DefaultStatuses.Closed
            Case Task.TaskTypeEnum.Request
                Return TaskStatus.DefaultStatuses.Complete
        End Select
    End Function
#Region " WORK METHODS "

    ''' <summary>
    ''' Records workflow history for a task that has already been built, saves its attachments, and
    ''' notifies Link with Nothing as the before-state. It does not call Mapper.Save itself.
    ''' </summary>
    Public Shared Sub ProcessNewTask(ByVal loggedUser As User, ByVal newTask As Task)
        Dim wflEntry As New WorkflowEntry
        Dim assignedTo As String = ""
        With newTask
            ' Joins the assignees' display names with ", ". Example: "Ann" and "Bo" give "Ann,
            ' Bo".
            For Each user As User In .Assignees
                If assignedTo = "" Then
                    assignedTo = user.DisplayName
                Else
                    assignedTo += ", " & user.DisplayName
                End If
            Next

            wflEntry = WorkflowService.AddWorkflowEntry(newTask, WorkflowEntry.ActionEnum.Add, 0, RM.GetResourceString("wfl_TaskNew"), loggedUser.UserID, loggedUser.UserID)

            ' The assignment entry is written only when at least one assignee has a non-blank
            ' name.
            If assignedTo.Trim <> "" Then
                WorkflowService.AddWorkflowEntry(newTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskAssigned") & "'" & assignedTo & "'", loggedUser.UserID)
            End If

            AttachmentService.SaveAttachments(newTask.Attachments, newTask, loggedUser)
            ' Link receives Nothing as the before-state, which marks the task as newly created.
            Link.Instance.OnChanged(loggedUser, Nothing, newTask)
        End With

    End Sub

    ''' <summary>
    ''' Saves an edit and logs each detected difference between the two snapshots as its own
    ''' workflow entry. The caller must supply taskBeforeEdit as an unmodified copy; if both
    ''' arguments are the same object, no differences are found.
    ''' </summary>
    Public Shared Sub ProcessEditTask(ByVal loggedUser As User, ByVal taskBeforeEdit As Task, ByVal taskAfterEdit As Task, ByVal updateLinkedObject As Boolean)
        Dim wflEntry As New WorkflowEntry
        Dim assignedTo As String = ""
        With taskAfterEdit
            For Each u As User In taskAfterEdit.Assignees
                If assignedTo = "" Then
                    assignedTo = u.DisplayName
                Else
                    assignedTo += ", " & u.DisplayName
                End If
            Next

            ' Only the net change in attachment count is logged. Adding one file and removing
            ' another leaves the counts equal, so no entry is written.
            If taskAfterEdit.Attachments.Count > taskBeforeEdit.Attachments.Count Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachAdded"), loggedUser.UserID)
            ElseIf taskAfterEdit.Attachments.Count < taskBeforeEdit.Attachments.Count Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachRemoved"), loggedUser.UserID)
            End If

            ' Attachments are saved before the task row. A failure in Mapper.Save therefore leaves
            ' the attachments already stored.
            AttachmentService.SaveAttachments(taskAfterEdit.Attachments, taskAfterEdit, loggedUser)

            ' The edited task must already exist, so anything other than an Update result,
            ' including an Insert, raises TaskServiceException.
            If Mapper.Save(taskAfterEdit) <> DACTasks.SaveResultEnum.Update Then
                Throw New TaskServiceException
            End If

            '' if changed assigned users
            If Not SameAssignees(taskBeforeEdit, taskAfterEdit) And taskAfterEdit.Assignees.Count <> 0 Then
                ' Logged when the set of assignee IDs changed and the task still has assignees.
                ' Clearing every assignee is logged by the separate unassigned entry below.
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskAssigned") & "'" & assignedTo & "'", loggedUser.UserID)
            End If
            '' ...unassigned
            If taskBeforeEdit.Assignees.Count <> 0 And taskAfterEdit.Assignees.Count = 0 Then
                ' Fires only on a transition from some assignees to none.
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskUnAssigned"), loggedUser.UserID)
            End If
            '' if changed the status
            If taskBeforeEdit.Status <> taskAfterEdit.Status Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_StatusChanged") & "'" & taskAfterEdit.StatusName & "'", loggedUser.UserID)
            End If
            '' if changed the priority
            If taskBeforeEdit.Priority <> taskAfterEdit.Priority Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_PriorityChanged"), loggedUser.UserID, loggedUser.UserID)
            End If
            '' if changed the description
            If taskBeforeEdit.Description <> taskAfterEdit.Description Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_DescriptionChanged"), loggedUser.UserID, loggedUser.UserID)
            End If
            '' if changed the title
            If taskBeforeEdit.Title <> taskAfterEdit.Title Then
                WorkflowService.AddWorkflowEntry(taskAfterEdit, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TitleChanged"), loggedUser.UserID, loggedUser.UserID)
            End If

            ' When the new status is treated as completed, every descendant is also set to its
            ' default completed status, recursively.
            If taskAfterEdit.TaskStatus.TreatAsCompleted Then
                ChangeChildTasksStatusToCompleted(taskAfterEdit, loggedUser)
            End If

            ' Runs last, after all saves and cascades, so Link sees the final state of the task.
            Link.Instance.OnChanged(loggedUser, taskBeforeEdit, taskAfterEdit)
        End With
    End Sub

    ''' <summary>
    ''' Sends delete notifications only: each subtask first, then the task itself, each with Nothing
    ''' as the after-state. Nothing is removed from storage here.
    ''' </summary>
    Public Shared Sub ProcessDeleteTask(ByVal loggedUser As User, ByVal oldTask As Task)
        For Each t As Task In DACTasks.GetAllSubTasks(oldTask)
            Link.Instance.OnChanged(loggedUser, t, Nothing)
        Next
        Link.Instance.OnChanged(loggedUser, oldTask, Nothing)
    End Sub

    ''' <summary>
    ''' Compares the two tasks' assignees as sets of UserID, first by count and then by checking
    ''' that each of a's users appears in b. Duplicates can mislead the check: a = {1,1} and b =
    ''' {1,2} have equal counts, and every ID in a is found in b, so the result is True.
    ''' </summary>
    Private Shared Function SameAssignees(ByVal a As Task, ByVal b As Task) As Boolean
        If a.Assignees.Count <> b.Assignees.Count Then Return False
        For Each u As User In a.Assignees
            Dim found As Boolean = False
            For Each v As User In b.Assignees
                ' The loop continues after a match because found only needs to become True once.
                If v.UserID = u.UserID Then found = True
            Next
            If Not found Then Return False
        Next
        Return True
    End Function

#End Region

#Region "|  ADD  |"

    ''' <summary>
    ''' Builds and inserts a new task, then writes the creation and assignment workflow entries,
    ''' saves attachments and notifies Link. Only a notification failure can be captured into
    ''' exception instead of being thrown, and only when throwException is False. Save and
    ''' attachment failures always propagate. aiAssignTo must be a non-null array, although it may
    ''' be empty.
    ''' </summary>
    Public Shared Function AddNewTask(ByVal loggedUser As User, ByVal astrDescr As String, ByVal astrTitle As String, ByVal adtEstComplDate As String, ByVal adEstDuration As String, ByVal aiProjectID As Integer, ByVal aiParentID As Integer, ByVal aiStatus As Integer, ByVal aiCatID As Integer, ByVal aiAssignTo As Integer(), ByRef acolAttaches As AttachmentCollection, ByVal billable As Boolean, ByVal billingType As Task.BillingTypeEnum, ByVal amount As Decimal, ByVal startDate As String, ByVal percentCompleted As Integer, ByVal priority As Integer, Optional ByVal throwException As Boolean = True, Optional ByRef exception As Exception = Nothing, Optional ByVal taskType As Task.TaskTypeEnum = Task.TaskTypeEnum.Task) As Task
        Dim objTask As New Task
        Dim objWorkflowEntry As New WorkflowEntry
        Dim strAssignedTo As String = ""
        With objTask
            ' Add the users to the assignees.
            For Each aiUserID As Integer In aiAssignTo
                ' UserService.Mapper.Find runs up to twice per ID, once for the assignee list and
                ' once for the display name.
                .Assignees.Add(UserService.Mapper.Find(aiUserID))
                If strAssignedTo = "" Then
                    strAssignedTo = DirectCast(UserService.Mapper.Find(aiUserID), User).DisplayName
                Else
                    strAssignedTo = strAssignedTo & ", " & DirectCast(UserService.Mapper.Find(aiUserID), User).DisplayName
                End If
            Next
            ' Set the other properties and add the task.
            .CategoryID = aiCatID
            ' astrDescr and astrTitle must not be Nothing, because Trim is called on both.
            .Description = astrDescr.Trim
            ' CDate parses with the current culture. An empty string leaves the date unset.
            If adtEstComplDate <> "" Then
                .EstCompletionDate = CDate(adtEstComplDate)
            Else
                .EstCompletionDate = Nothing
            End If
            If adEstDuration <> "" Then
                .EstDuration = Decimal.Parse(adEstDuration.ToString)
            Else
                ' An empty duration is stored as Decimal.MinValue here. UpdateTask stores
                ' Decimal.Zero in the same case.
                .EstDuration = Decimal.MinValue
            End If

            .ParentID = aiParentID
            .ProjectID = aiProjectID
            .Status = aiStatus
            .Title = astrTitle.Trim
            .Billable = billable
            .BillingType = billingType
            .Amount = amount
            .TaskType = taskType

            If startDate <> "" Then
                ' Date.Parse also uses the current culture, so callers must pass dates in that
                ' culture's format.
                .StartDate = Date.Parse(startDate)
            Else
                .StartDate = Nothing
            End If

            .PercentCompleted = percentCompleted
            .Priority = priority
        End With

        '' save task in database

        If Mapper.Save(objTask) <> DACTasks.SaveResultEnum.Insert Then
            ' A new task must come back as an Insert. Workflow entries are written after this
            ' point so that the task has its ID.
            Throw New TaskServiceException
        End If

        objWorkflowEntry = WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Add, 0, RM.GetResourceString("wfl_TaskNew"), loggedUser.UserID, loggedUser.UserID)

        If strAssignedTo.Trim <> "" Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskAssigned") & "'" & strAssignedTo & "'", loggedUser.UserID)
        End If

        ' now we add the attachments
        If acolAttaches IsNot Nothing Then
            ' Attachments are skipped when the collection is Nothing. The second AddNewTask
            ' overload and CopyTasks rely on this.
            AttachmentService.SaveAttachments(acolAttaches, objTask, loggedUser)
        End If
        Try
            Link.Instance.OnChanged(loggedUser, Nothing, objTask)
        Catch ex As Exception
            ' With throwException False the exception is handed back through the ByRef argument
            ' and the task is still returned. CopyTasks and the other AddNewTask overload use this
            ' path.
            If throwException Then
                Throw
            Else
                exception = ex
            End If
        End Try
        Return objTask
    End Function

    ''' <summary>
    ''' Delegates to the field-by-field overload and passes Nothing as the assignee list, so the
    ''' current assignees are kept. The date and duration fields go through implicit conversion to
    ''' the String and Date parameters.
    ''' </summary>
    Public Shared Function UpdateTask(ByVal loggedUser As User, ByVal taskToUpdate As Task) As Task
        With taskToUpdate
            Return UpdateTask(loggedUser, .TaskID, .Description, .Title, .EstCompletionDate, .EstDuration, .ProjectID, .ParentID, .Status, .CategoryID, _
                .Attachments, .Billable, .BillingType, .Amount, .StartDate, .PercentCompleted, .Priority, Nothing)
        End With
    End Function

    ''' <summary>
    ''' Loads the stored task by ID, applies the new values, logs the differences against a clone
    ''' taken before the change, and saves. Passing Nothing for assigneeIDList keeps the existing
    ''' assignees.
    ''' </summary>
    Public Shared Function UpdateTask(ByVal loggedUser As User, ByVal aiTaskID As Integer, ByVal astrDescr As String, ByVal astrTitle As String, ByVal adtEstComplDate As String, ByVal adEstDuration As String, ByVal aiProjectID As Integer, ByVal aiParentID As Integer, ByVal aiStatus As Integer, ByVal aiCatID As Integer, ByRef acolAttaches As ArrayList, ByVal billable As Boolean, ByVal billingType As Task.BillingTypeEnum, ByVal amount As Decimal, ByVal startDate As Date, ByVal percentCompleted As Integer, ByVal priority As Integer, ByVal assigneeIDList As Integer()) As Task

        ' If no task has this ID, the mapper's Find behaviour decides what happens. Nothing is
        ' checked here.
        Dim objTask As Task = DirectCast(Mapper.Find(aiTaskID), Task)

        ' The clone must be taken before any property is set. It is the before-state for the
        ' workflow comparisons and for Link.
        Dim clonedTask As Task = objTask.Clone()

        Dim objWorkflowEntry As New WorkflowEntry

        Dim strAssignedTo As String = ""

        With objTask

            ' Add the users to the assignees.
            If assigneeIDList IsNot Nothing Then
                ' A non-null list replaces the assignees entirely. An empty array therefore
                ' unassigns everyone and produces the unassigned entry below.
                objTask.Assignees.Clear()
                For Each aiUserID As Integer In assigneeIDList
                    objTask.Assignees.Add(UserService.Mapper.Find(aiUserID))
                    If strAssignedTo = "" Then
                        strAssignedTo = DirectCast(UserService.Mapper.Find(aiUserID), User).DisplayName
                    Else
                        strAssignedTo = strAssignedTo & ", " & DirectCast(UserService.Mapper.Find(aiUserID), User).DisplayName
                    End If
                Next
            End If

            ' Set the other properties and add the task.
            .CategoryID = aiCatID
            .Description = astrDescr.Trim
            If adtEstComplDate <> "" Then
                .EstCompletionDate = CDate(adtEstComplDate)
            Else
                .EstCompletionDate = Nothing
            End If
            If adEstDuration <> "" Then
                .EstDuration = Decimal.Parse(adEstDuration.ToString)
            Else
                ' Unlike AddNewTask, an empty duration becomes zero.
                .EstDuration = Decimal.Zero
            End If

            .ParentID = aiParentID

            .ProjectID = aiProjectID
            .Status = aiStatus
            .Title = astrTitle.Trim
            .Billable = billable
            .BillingType = billingType
            .Amount = amount
            .StartDate = startDate
            .PercentCompleted = percentCompleted
            .Priority = priority


        End With

        ' now we add or remove the attachments
        If objTask.Attachments.Count < acolAttaches.Count Then
            ' Compares the stored attachment count with the incoming list before saving. Example:
            ' 2 stored and 3 passed gives "added". acolAttaches must not be Nothing.
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachAdded"), loggedUser.UserID)
        ElseIf objTask.Attachments.Count > acolAttaches.Count Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachRemoved"), loggedUser.UserID)
        End If

        ' Attachments are saved before the task row, as in ProcessEditTask.
        AttachmentService.SaveAttachments(acolAttaches, objTask, loggedUser)

        ' save task in database
        If Mapper.Save(objTask) <> DACTasks.SaveResultEnum.Update Then
            ' Anything other than an Update result raises TaskServiceException, after the
            ' attachments are already saved.
            Throw New TaskServiceException
        End If

        ' if changed assigned users 
        If Not SameAssignees(clonedTask, objTask) And objTask.Assignees.Count <> 0 Then
            ' strAssignedTo stays empty when assigneeIDList is Nothing. The names are shown only
            ' when the list was supplied.
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskAssigned") & "'" & strAssignedTo & "'", loggedUser.UserID)
        End If
        ' ...unassigned
        If clonedTask.Assignees.Count <> 0 And objTask.Assignees.Count = 0 Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TaskUnAssigned"), loggedUser.UserID)
        End If
        ' if changed the status
        If clonedTask.Status <> objTask.Status Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_StatusChanged") & "'" & objTask.StatusName & "'", loggedUser.UserID)
        End If
        ' if changed the priority
        If clonedTask.Priority <> objTask.Priority Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_PriorityChanged"), loggedUser.UserID, loggedUser.UserID)
        End If
        ' if changed the description
        If clonedTask.Description <> objTask.Description Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_DescriptionChanged"), loggedUser.UserID, loggedUser.UserID)
        End If
        ' if changed the title
        If clonedTask.Title <> objTask.Title Then
            WorkflowService.AddWorkflowEntry(objTask, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_TitleChanged"), loggedUser.UserID, loggedUser.UserID)
        End If

        ' The clone carries the pre-edit state, so Link can compare old and new values.
        Link.Instance.OnChanged(loggedUser, clonedTask, objTask)

        Return objTask
    End Function

    ''' <summary>
    ''' Walks the task tree depth-first, so each child is saved and notified before its own
    ''' children. Every descendant is set to the completed status for its type, even if it was
    ''' already completed.
    ''' </summary>
    Public Shared Sub ChangeChildTasksStatusToCompleted(ByVal ts As Task, ByVal loggedUser As User)
        For Each t As Task In ts.Tasks
            ' Cloned before the status changes, so Link receives the old status as the
            ' before-state.
            Dim clonedTask As Task = t.Clone

            t.Status = GetDefaultCompletedStatus(t.TaskType)
            ' The workflow entry is written before the save. A failing save therefore leaves the
            ' entry in place and raises TaskServiceException, which stops the rest of the cascade.
            WorkflowService.AddWorkflowEntry(t, WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_StatusChanged") & "'" & t.StatusName & "'", loggedUser.UserID, loggedUser.UserID)

            If Mapper.Save(t) <> DACTasks.SaveResultEnum.Update Then
                Throw New TaskServiceException
            End If

            Link.Instance.OnChanged(loggedUser, clonedTask, t)

            ' Recursion depth equals the depth of the subtask tree below ts.
            ChangeChildTasksStatusToCompleted(t, loggedUser)
        Next
    End Sub

#End Region

#Region "|  Tools  |"

    Public Shared ReadOnly Property DT_NOTSET() As String
        Get
            ' Formats DateTime.MinValue with "yy/MM/dd". The "/" is replaced by the current
            ' culture's date separator, so the result depends on culture, for example "01/01/01"
            ' under the invariant culture.
            Return _dtnotset.ToString("yy/MM/dd")
        End Get
    End Property

    ''' <summary>
    ''' Deletes through the mapper and only then notifies Link with Nothing as the after-state. A
    ''' failed delete throws before any notification is sent.
    ''' </summary>
    Public Shared Sub RemoveTask(loggedUser As User, ByRef aobjTask As Task)

        If Not Mapper.Delete(aobjTask) Then
            Throw New TaskServiceException
        End If
        Link.Instance.OnChanged(loggedUser, aobjTask, Nothing)
    End Sub

    Public Shared Function CanDelete(ByVal task As Task) As Boolean
        ' A task counts as deletable only when it has no time entries.
        Return Mapper.GetTimeEntryCount(task.TaskID) = 0
    End Function

    ''' <summary>
    ''' Runs sp_TGGetTasks and, unless only a count is requested, adds an AssignedTo column built
    ''' from the second result table. The table returned is always the first result table.
    ''' </summary>
    Public Shared Function TGRequestList(ByVal isParentProject As Boolean, ByVal parentIDs As Integer(), ByVal isLinearList As Boolean, tgf As TaskGridFilterParams, ByVal countOnly As Boolean, ByVal authorizedTaskIDS As Integer()) As DataTable
        ' The linear-list argument is forced to True whenever an assignee filter is set, whatever
        ' isLinearList says.
        Dim ds As DataSet = _
            CType(StorageProxy.Storage.ExecuteCommand("sp_TGGetTasks", parentIDs, isParentProject, _
                isLinearList Or tgf.taskAssigneeID <> 0, tgf.dateFrom, tgf.dateTo, tgf.projectID, tgf.taskType, tgf.taskCategoryAbbr, _
                tgf.taskStatusName, tgf.taskAssigneeID, tgf.showCompletedTasks, tgf.taskCustomerID, countOnly, authorizedTaskIDS, tgf.taskOwnerID), DataSet)

        Dim dt As DataTable = ds.Tables(0)

        '' if need count only, return
        If countOnly Then
            ' The count query returns before the AssignedTo column is added, so its table has no
            ' such column.
            Return ds.Tables(0)
        End If

        ' The second table holds assignee names keyed by TaskID. Each task row reads its names
        ' from it through a DataView filter.
        Dim dtChildren As DataTable = ds.Tables(1)
        Dim dv As DataView
        Dim parID As Integer
        Dim row As DataRow
        Dim sourceView As DataRowView

        ds.Tables(0).Columns.Add("AssignedTo")

        For Each row In dt.Rows
            ' Only rows with a negative ID receive assignee names. The task ID is the absolute
            ' value of that ID.
            If row("ID") < 0 Then
                dv = New DataView(dtChildren)
                ' Example: a row with ID -42 gives parID 42 and the filter "TaskID = 42".
                parID = System.Math.Abs(row("ID"))
                dv.RowFilter = "TaskID = " & parID.ToString
                If dv.Count > 0 Then
                    For Each sourceView In dv
                        ' The new column starts as DBNull, so the first name is assigned and later
                        ' names are appended. Names "Ann" and "Bo" give "Ann<br>Bo".
                        If row("AssignedTo") Is Convert.DBNull Then
                            row("AssignedTo") = sourceView("AssignedToName")
                        Else
                            row("AssignedTo") &= "<br>" & CType(sourceView("AssignedToName"), String)
                        End If
                    Next
                Else
                    ' A task with no assignee rows shows the localized "not assigned" message
                    ' instead of being left blank.
                    row("AssignedTo") = Common.Configuration.ResourceProvider.GetResourceString("msgTaskNotAssigned")
                End If
            Else
                ' Rows with a non-negative ID get an empty string rather than DBNull.
                row("AssignedTo") = ""
            End If
        Next

        Return ds.Tables(0)

    End Function

#End Region

#Region "|  Copy Task  |"

    ''' <summary>
    ''' Copies the selected tasks, with their subtasks among the selection, into project projID and
    ''' returns the new task IDs in creation order. Notification failures are not thrown: the last
    ''' captured exception is handed back through exception. Failures when saving a task do
    ''' propagate.
    ''' </summary>
    Public Shared Function CopyTasks(ByVal ids As String, ByVal projID As Integer, ByVal curUser As User, ByRef exception As Exception) As ArrayList

        Dim newTaskIDs As New ArrayList

        ' The thread-static flag and exception are reset here because SaveChildRows also writes
        ' them during this run.
        IsNotificationError = False
        caughtEx = Nothing

        ' Loads the whole task table. The selection and the child lookups below filter it in
        ' memory.
        Dim dt As DataTable = Mapper.GetAllTasks()
        Dim currentProj As Project = CType(ProjectService.Mapper.Find(projID), Project)
        Dim assigningRight As Boolean

        ' Users who may assign in the target project get unassigned copies. Everyone else gets
        ' copies assigned to themselves.
        If PermissionSystem.PermissionService.ProjectCanAssignRight(curUser, currentProj) Then
            assigningRight = True
        Else
            assigningRight = False
        End If

        newTaskIDs.Clear()

        ' Declared with two slots, but only slot 0 is set. The primary key is just TaskID.
        Dim pkeys(1) As DataColumn
        pkeys(0) = dt.Columns("TaskID")
        dt.PrimaryKey = pkeys

        Dim idList() As String = ids.Split(",")

        Dim exString As String = ""
        ' ids must end with one extra character, which Substring removes. Example: "12,15,"
        ' becomes "12,15". An empty ids makes Substring throw.
        Dim idFilter As String = JoinTaskIds(ids.Substring(0, ids.Length - 1))
        ' JoinTaskIds has already rewritten each ID as a parsed integer, so this filter contains
        ' only digits and commas.
        Dim rows() As DataRow = dt.[Select]("TaskID in (" & idFilter & ")")
        Dim parentTaskTable As New DataTable
        ' parentTaskTable holds only the selected rows. SaveChildRows searches it for children, so
        ' unselected subtasks are not copied.
        parentTaskTable = dt.Clone

        Dim i As Int32 = 0
        For i = 0 To rows.Length - 1
            parentTaskTable.ImportRow(rows(i))
        Next

        ' Selected tasks whose parent is not selected are the roots of the copy. They are created
        ' at top level, with parent 0, in the target project.
        Dim dtSelect() As DataRow = dt.[Select]("ParentID not in (" & idFilter & ") AND TaskID in (" & idFilter & ")")
        ' Maps each source TaskID to the TaskID of its copy. SaveChildRows uses it to find the new
        ' parent ID.
        Dim tHT As New Hashtable
        ' The target project's categories, which the loop grows as missing categories are created.
        Dim catColl As CategoryCollection = CategoryService.Mapper.GetCategories(projID)

        Dim r As Integer
        Dim catSearched As Category
        Dim atts As AttachmentCollection
        Dim colAtt As AttachmentCollection

        For r = 0 To dtSelect.Length - 1
            Dim objTask As New Task
            ' The source category is fetched to get its name, abbreviation and duration for
            ' matching or recreating it.
            catSearched = DirectCast(CategoryService.Mapper.Find(dtSelect(r)("CategoryID")), Category)
            atts = AttachmentService.Mapper.GetAttachments(CInt(dtSelect(r)("TaskID")), Convert.ToInt32(Attachment.ParentTypeEnum.Task))
            colAtt = New AttachmentCollection
            ' The source task's project ID gives the folder that the attachment files are read
            ' from.
            Dim pProjID As Integer = (CType(ProjectService.Mapper.Find(dtSelect(r)("ProjectID")), Project)).ProjectID

            ' Each attachment is rebuilt as a new object so that the copy saves its own file, not
            ' a link to the source record.
            For Each at As Attachment In atts
                Dim attnew As New Attachment
                attnew.FileName = at.FileName
                attnew.ParType = Attachment.ParentTypeEnum.Task
                attnew.Size = at.Size
                attnew.TempFileName = at.TempFileName
                attnew.Type = at.Type
                attnew.TempFileName = RootFolder & "projects\" & pProjID.ToString() & "\tasks\" & dtSelect(r)("TaskID") & "\" & at.FileName & ".12345"
                ' In "db" upload mode the bytes come from the stored contents. Otherwise they are
                ' read from the source task's folder under RootFolder.
                If UploadMode = "db" Then
                    Attachment.ReadFile(at.FileContents, attnew)
                Else
                    Attachment.ReadFile(RootFolder & "projects\" & pProjID & "\tasks\" & dtSelect(r)("TaskID") & "\" & at.FileName, attnew)
                End If
                colAtt.Add(attnew)
            Next

            Dim searchCat As Category = Nothing

            ' Categories are matched by name only. When several share a name, the last match in
            ' the collection wins.
            For Each cat As Category In catColl
                If catSearched.Name = cat.Name Then searchCat = cat
            Next

            ' A missing category is created in the target project and added to catColl, so later
            ' tasks in this run reuse it instead of creating duplicates.
            If searchCat Is Nothing Then
                Dim newCat As New Category
                newCat.Name = catSearched.Name
                newCat.Abbreviation = catSearched.Abbreviation
                newCat.EstDuration = catSearched.EstDuration
                newCat.ProjectID = projID
                CategoryService.Mapper.Save(newCat)
                catColl.Add(newCat)
                searchCat = newCat
            End If
            If assigningRight Then
                ' DBNull dates and durations are passed as empty strings, which AddNewTask treats
                ' as unset. Dates are converted to strings and parsed back with the current
                ' culture.
                objTask = AddNewTask(curUser, CStr(dtSelect(r)("Description")), CStr(dtSelect(r)("Title")), CStr(IIf(dtSelect(r)("EstCompletionDate").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("EstCompletionDate"))), CStr(IIf(dtSelect(r)("EstDuration").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("EstDuration"))), projID, 0, CInt(dtSelect(r)("Status")), searchCat.CategoryID, New Integer() {}, colAtt, CBool(dtSelect(r)("Billable")), CType(CInt(dtSelect(r)("BillType")), Task.BillingTypeEnum), CDec(dtSelect(r)("Amount")), CType(IIf(dtSelect(r)("StartDate").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("StartDate")), String), CInt(dtSelect(r)("PercentCompleted")), CInt(dtSelect(r)("Priority")), False, caughtEx)
                ' caughtEx is never cleared between calls, so after the first failure this stays
                ' True for every later task.
                If Not caughtEx Is Nothing Then
                    IsNotificationError = True
                End If
                newTaskIDs.Add(objTask.TaskID)
            Else
                objTask = AddNewTask(curUser, CStr(dtSelect(r)("Description")), CStr(dtSelect(r)("Title")), CStr(IIf(dtSelect(r)("EstCompletionDate").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("EstCompletionDate"))), CStr(IIf(dtSelect(r)("EstDuration").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("EstDuration"))), projID, 0, CInt(dtSelect(r)("Status")), searchCat.CategoryID, New Integer() {curUser.UserID}, colAtt, CBool(dtSelect(r)("Billable")), CType(CInt(dtSelect(r)("BillType")), Task.BillingTypeEnum), CDec(dtSelect(r)("Amount")), CType(IIf(dtSelect(r)("StartDate").GetType.Equals(GetType(DBNull)), "", dtSelect(r)("StartDate")), String), CInt(dtSelect(r)("PercentCompleted")), CInt(dtSelect(r)("Priority")), False, caughtEx)
                If Not caughtEx Is Nothing Then
                    IsNotificationError = True
                End If
                newTaskIDs.Add(objTask.TaskID)
            End If
            ' Hashtable.Add throws if the same source TaskID is copied twice.
            tHT.Add(dtSelect(r)("TaskID"), objTask.TaskID)

            ' Copies this root's selected descendants right away, before the next root.
            SaveChildRows(parentTaskTable, tHT, dtSelect(r), catColl, projID, curUser, assigningRight, newTaskIDs)
        Next

        ' Only the most recent captured exception is reported, even when several copies failed to
        ' notify.
        If IsNotificationError Then exception = caughtEx
        Return newTaskIDs
    End Function

    ''' <summary>
    ''' Parses each comma-separated part as an invariant-culture Integer and joins the parts again
    ''' with ",". Blank parts are skipped. Example: "12, ,15" gives "12,15". A non-numeric part
    ''' raises FormatException.
    ''' </summary>
    Private Shared Function JoinTaskIds(ByVal ids As String) As String
        Dim parsed As New System.Collections.Generic.List(Of String)
        For Each part As String In ids.Split(","c)
            If part.Trim() <> "" Then
                parsed.Add(Integer.Parse(part.Trim(), System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return String.Join(",", parsed)
    End Function

    ''' <summary>
    ''' Recursively copies the children of parTask found in dtNew, which holds only the selected
    ''' rows. ht maps the parent's source ID to its new ID. It shares the category collection, the
    ''' ID list and the thread-static error fields with CopyTasks.
    ''' </summary>
    Private Shared Sub SaveChildRows(ByRef dtNew As DataTable, ByRef ht As Hashtable, ByVal parTask As DataRow, ByVal catcoll As CategoryCollection, ByVal projID As Integer, ByVal curUser As User, ByVal canAssign As Boolean, ByRef taskIDs As ArrayList)
        Dim atts As AttachmentCollection
        Dim colAtt As AttachmentCollection
        Dim r As Integer
        Dim catSearched As Category
        ' The filter text is built from the parent's TaskID value taken from the table itself.
        Dim dtSelectNew() As DataRow = dtNew.[Select]("ParentID = " & parTask("TaskID"))

        ' Each child is copied and then immediately recursed into, so the new IDs come out in
        ' depth-first order.
        For r = 0 To dtSelectNew.Length - 1
            atts = AttachmentService.Mapper.GetAttachments(CInt(dtSelectNew(r)("TaskID")), Convert.ToInt32(Attachment.ParentTypeEnum.Task))
            colAtt = New AttachmentCollection
            Dim pProjID As Integer = (CType(ProjectService.Mapper.Find(dtSelectNew(r)("ProjectID")), Project)).ProjectID
            For Each at As Attachment In atts
                Dim attnew As New Attachment
                attnew.FileName = at.FileName
                attnew.ParType = Attachment.ParentTypeEnum.Task
                attnew.Size = at.Size
                attnew.TempFileName = at.TempFileName
                attnew.Type = at.Type
                attnew.TempFileName = RootFolder & "projects\" & pProjID.ToString() & "\tasks\" & dtSelectNew(r)("TaskID") & "\" & at.FileName & ".12345"
                If UploadMode = "db" Then
                    Attachment.ReadFile(at.FileContents, attnew)
                Else
                    Attachment.ReadFile(RootFolder & "projects\" & pProjID & "\tasks\" & dtSelectNew(r)("TaskID") & "\" & at.FileName, attnew)
                End If
                colAtt.Add(attnew)
            Next

            ' Category matching and creation follow the same rules as in CopyTasks. New categories
            ' are added to the shared catcoll.
            catSearched = DirectCast(CategoryService.Mapper.Find(dtSelectNew(r)("CategoryID")), Category)

            Dim searchCat As Category = Nothing

            For Each cat As Category In catcoll
                If catSearched.Name = cat.Name Then searchCat = cat
            Next

            ' Created categories take the source category's name, abbreviation and estimated
            ' duration, but belong to the target project.
            If searchCat Is Nothing Then
                Dim newCat As New Category
                newCat.Name = catSearched.Name
                newCat.Abbreviation = catSearched.Abbreviation
                newCat.EstDuration = catSearched.EstDuration
                newCat.ProjectID = projID

                CategoryService.Mapper.Save(newCat)
                catcoll.Add(newCat)
                searchCat = newCat
            End If

            Dim objTask As New Task
            If canAssign Then
                ' The parent ID comes from ht, so the parent must already have been copied. The
                ' call order in CopyTasks and in the recursion ensures this.
                objTask = AddNewTask(curUser, CStr(dtSelectNew(r)("Description")), CStr(dtSelectNew(r)("Title")), CStr(IIf(dtSelectNew(r)("EstCompletionDate").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("EstCompletionDate"))), CStr(IIf(dtSelectNew(r)("EstDuration").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("EstDuration"))), projID, CInt(ht(parTask("TaskID"))), CInt(dtSelectNew(r)("Status")), searchCat.CategoryID, New Integer() {}, colAtt, CBool(dtSelectNew(r)("Billable")), CType(CInt(dtSelectNew(r)("BillType")), Task.BillingTypeEnum), CDec(dtSelectNew(r)("Amount")), CStr(IIf(dtSelectNew(r)("StartDate").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("StartDate"))), CInt(dtSelectNew(r)("PercentCompleted")), CInt(dtSelectNew(r)("Priority")), False, caughtEx)
                taskIDs.Add(objTask.TaskID)
            Else
                objTask = AddNewTask(curUser, CStr(dtSelectNew(r)("Description")), CStr(dtSelectNew(r)("Title")), CStr(IIf(dtSelectNew(r)("EstCompletionDate").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("EstCompletionDate"))), CStr(IIf(dtSelectNew(r)("EstDuration").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("EstDuration"))), projID, CInt(ht(parTask("TaskID"))), CInt(dtSelectNew(r)("Status")), searchCat.CategoryID, New Integer() {curUser.UserID}, colAtt, CBool(dtSelectNew(r)("Billable")), CType(CInt(dtSelectNew(r)("BillType")), Task.BillingTypeEnum), CDec(dtSelectNew(r)("Amount")), CStr(IIf(dtSelectNew(r)("StartDate").GetType.Equals(GetType(DBNull)), "", dtSelectNew(r)("StartDate"))), CInt(dtSelectNew(r)("PercentCompleted")), CInt(dtSelectNew(r)("Priority")), False, caughtEx)
                taskIDs.Add(objTask.TaskID)
            End If
            ' A single check after either branch. It records a failure left by this call or by any
            ' earlier one, because caughtEx is not cleared between calls.
            If Not caughtEx Is Nothing Then IsNotificationError = True
            ' The child's source ID is recorded before recursing, so its own children can find
            ' their new parent.
            ht.Add(dtSelectNew(r)("TaskID"), objTask.TaskID)

            ' The same dtNew and ht flow through every level, so later siblings and their subtrees
            ' see all mappings made so far.
            SaveChildRows(dtNew, ht, dtSelectNew(r), catcoll, projID, curUser, canAssign, taskIDs)
        Next
    End Sub

#End Region

#Region "|  Task adding for some Add functions  |"

    ''' <summary>
    ''' Return the table of bugs the user is authorized to see.
    ''' </summary>
    Public Shared Function RequestBugList(queryUser As User) As DataTable

        ' The authorized bug IDs limit the list, and the user's ShowCompletedTasks option decides
        ' whether completed bugs are included.
        Dim ids As Integer() = PermissionSystem.PermissionService.GetAuthorizedBugList(queryUser, 0)
        Return Mapper.GetTaskListByIDsAndType(ids, Task.TaskTypeEnum.Bug, queryUser.UserOptions.ShowCompletedTasks)

    End Function

    ''' <summary>
    ''' Return the table of requests the user is authorized to see.
    ''' </summary>
    Public Shared Function RequestRequestList(queryUser As User) As DataTable

        ' Same pattern as RequestBugList, applied to Request-type tasks.
        Dim ids As Integer() = PermissionSystem.PermissionService.GetAuthorizedRequestList(queryUser, 0)
        Return Mapper.GetTaskListByIDsAndType(ids, Task.TaskTypeEnum.Request, queryUser.UserOptions.ShowCompletedTasks)

    End Function

#End Region

    ''' <summary>
    ''' Creates a task from a user name and project name. It returns False only when either lookup
    ''' raises ObjectNotFoundException and True once AddNewTask returns. Other exceptions propagate.
    ''' </summary>
    Public Shared Function AddNewTask(ByVal taskType As Task.TaskTypeEnum, ByVal projectName As String, ByVal loggedUser As String, ByVal title As String, ByVal descr As String) As Boolean
        Dim users As User
        Dim assigneeIDs() As Integer
        Dim cat As Category
        Try
            ' Only a missing user is turned into False. Other lookup errors propagate.
            users = UserService.Mapper.GetUserByUserName(loggedUser)
        Catch ex As ObjectNotFoundException
            Return False
        End Try

        Dim proj As Project
        Try
            ' Find project.
            proj = ProjectService.Mapper.Find(GetType(Project), New PropertyDescriptionEntry("Name", projectName))
        Catch ex As ObjectNotFoundException
            ' The project is looked up by its Name property through a property descriptor, not by
            ' ID.
            Return False
        End Try

        ' Bugs and requests use the project's configured category and default assignee, with an
        ' assignee ID of 0 meaning none. Plain tasks use the first category and no assignees.
        Select Case taskType
            Case Task.TaskTypeEnum.Bug
                ' If FindByID finds nothing, cat stays Nothing and the check below falls back to
                ' the first category.
                cat = CType(proj.Categories.FindByID(proj.BugCategoryID), Category)
                If proj.BugAssigneeID <> 0 Then
                    assigneeIDs = New Integer() {proj.BugAssigneeID}
                End If
            Case Task.TaskTypeEnum.Request
                cat = CType(proj.Categories.FindByID(proj.ReqCategoryID), Category)
                If proj.ReqAssigneeID <> 0 Then
                    assigneeIDs = New Integer() {proj.ReqAssigneeID}
                End If
            Case Task.TaskTypeEnum.Task
                ' Categories(0) needs at least one category in the project, both here and in the
                ' fallback below.
                cat = CType(proj.Categories(0), Category)
                assigneeIDs = New Integer() {}
        End Select

        ' Also covers task types that no Case handles, which leave cat unset.
        If cat Is Nothing Then
            cat = CType(proj.Categories(0), Category)
        End If

        ' Bugs and requests with no configured assignee reach here with no array, and AddNewTask
        ' needs a non-null one.
        If assigneeIDs Is Nothing Then
            assigneeIDs = New Integer() {}
        End If
        ' Add the task.
        Dim createException As Exception
        ' Creates the task with status Available, Medium priority, no dates or duration, billable
        ' with billing type None and zero amount, and no attachments. throwException is False, so
        ' a notification failure goes into createException instead of being thrown.
        AddNewTask(users, descr, title, _
            "", "", proj.ProjectID, 0, _
            TaskStatus.DefaultStatuses.Available, cat.CategoryID, _
            assigneeIDs, Nothing, True, Task.BillingTypeEnum.None, Decimal.Zero, "", 0, _
            Task.TaskPriorityEnum.Medium, False, createException, taskType)

        ' The result does not reflect createException, so True is returned even when notification
        ' failed.
        Return True
    End Function

End Class
