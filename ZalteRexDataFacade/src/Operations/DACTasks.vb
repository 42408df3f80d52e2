' Maps task rows in TT_Tasks, keyed by TaskID, to Task objects through the custom-fields mapper,
' and adds task queries, filters and assignee handling on one shared StorageProxy. Insert, Update
' and Delete defer to the base mapper and touch related data in a fixed order. Assignee rows are
' written only after a successful insert or update, and all nested subtasks are removed before the
' task itself. Read methods either map rows with CreateObject and filter them in memory, or return
' raw results. Several of those raw results come from text commands whose ? marks are filled from
' an object array.
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Imports System.Data
Imports System.Data.SqlClient

Namespace Operations

    Public Class DACTasks
        Inherits CustomFieldsMapper

        Shared storage As StorageProxy = StorageProxy.Storage

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.TaskCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Task"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "TaskID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Tasks"
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Task)
            End Get
        End Property

        Public Function GetAllTasks(ByVal IncludeCompleted As Boolean) As TaskCollection
            Dim r As DataSet
            Dim aobjDR As DataRow
            Dim tasks As New TaskCollection
            Dim tmpTask As Task
            r = storage.ExecuteCommand("sp_GetAllTasks")

            For Each aobjDR In r.Tables(0).Rows

                tmpTask = CreateObject(aobjDR)
                ' A task is left out only when IncludeCompleted is False and its project's status
                ' is named "Completed". For example, IncludeCompleted False with project status
                ' "Completed" skips the task, and every other combination keeps it.
                If Not ((Not IncludeCompleted) And tmpTask.Project.ProjectStatus.Name = "Completed") Then
                    tasks.Add(tmpTask)
                End If

            Next

            Return tasks

        End Function

        ''' <summary>
        ''' Runs the same command but returns the unmapped first table, with no completed filter.
        ''' </summary>
        Public Function GetAllTasks() As DataTable

            Dim r As DataSet

            r = storage.ExecuteCommand("sp_GetAllTasks")
            Return r.Tables(0)
        End Function

        Public Function GetAllProjectTasks(ByVal ProjID As Integer) As TaskCollection
            Dim r As DataSet = storage.ExecuteCommand("sp_GetAllProjectTasks", ProjID)
            Dim aobjDR As DataRow
            Dim tasks As New TaskCollection
            Dim tmpTask As Task

            For Each aobjDR In r.Tables(0).Rows

                tmpTask = CreateObject(aobjDR)
                tasks.Add(tmpTask)

            Next

            Return tasks


        End Function

        Public Function GetProjectTasksForUser(ByVal UserID As Integer, ByVal ProjID As Integer, ByVal ReturnParentTasks As Boolean, ByVal ShowCompletedTasks As Boolean) As TaskCollection

            Dim r As DataSet
            Dim aobjDR As DataRow
            Dim tasks As New TaskCollection
            Dim tmpTask As Task
            Dim taskNum As Integer
            r = storage.ExecuteCommand("sp_GetTasksForUser", UserID, ProjID)

            For Each aobjDR In r.Tables(0).Rows

                tmpTask = CreateObject(aobjDR)
                taskNum = CInt(aobjDR("TaskNum"))
                ' Two filters apply in order. First, a task marked TreatAsCompleted passes only
                ' when ShowCompletedTasks is True. Then, when ReturnParentTasks is False, only
                ' rows whose TaskNum is 0 are kept, so for example TaskNum 3 is dropped.
                If ShowCompletedTasks Or (Not tmpTask.TaskStatus.TreatAsCompleted) Then
                    If Not ReturnParentTasks Then

                        If taskNum = 0 Then
                            tasks.Add(tmpTask)
                        End If
                    Else
                        tasks.Add(tmpTask)
                    End If
                End If

            Next

            Return tasks

        End Function

        ''' <summary>
        ''' Any failure, including a result that cannot be cast to Decimal such as DBNull, is
        ''' returned as 0, so callers cannot tell an error from a zero total.
        ''' </summary>
        Public Function GetTimeOnTask(ByVal TaskID As Integer) As Decimal
            Try
                Return CType(storage.ExecuteCommand("sp_GetTimeOnTask", TaskID), Decimal)
            Catch
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' As in GetTimeOnTask, any failure or non-integer result gives 0. GetPercentCompleted
        ''' below follows the same rule.
        ''' </summary>
        Public Function GetTimeEntryCount(ByVal TaskID As Integer) As Integer
            Try
                Return CType(storage.ExecuteCommand("sp_GetTimeEntriesCountForTask", TaskID), Integer)
            Catch
                Return 0
            End Try
        End Function

        Public Function GetPercentCompleted(ByVal taskID As Integer) As Double
            Try
                Return CType(storage.ExecuteCommand("sp_GetPercentCompleted", taskID), Double)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Sub UpdatePercentCompleted(ByVal percent As Integer, ByVal taskID As Integer)
            storage.ExecuteCommand("sp_UpdatePercentCompleted", percent, taskID)
        End Sub

        ''' <summary>
        ''' Assignee rows are added only after the base insert succeeds, with one sp_AddTaskAssignee
        ''' call per user, using the TaskID the task holds at that point. The task's User reference
        ''' cache is flushed afterwards.
        ''' </summary>
        Public Overrides Function Insert(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            If MyBase.Insert(domainObj) Then
                Dim taskObj As Task = domainObj
                Dim item As User
                For Each item In taskObj.Assignees
                    storage.ExecuteCommand("sp_AddTaskAssignee", taskObj.TaskID, item.UserID)
                Next
                taskObj.FlushRefCache(GetType(User))
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Linear search of idList for userID. Update uses it to skip users who already have an
        ''' assignee row.
        ''' </summary>
        Private Function hasID(ByVal userID As Integer, ByVal idList As Integer()) As Boolean
            Dim idnum As Integer
            For Each idnum In idList
                If idnum = userID Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' After a successful base update, brings the assignee rows in line with taskObj.Assignees
        ''' in two passes. The first pass deletes stored assignees missing from the object, and the
        ''' second re-reads the table and inserts object assignees not yet stored. With an empty
        ''' Assignees list only the delete pass runs, and it removes every stored assignee.
        ''' </summary>
        Public Overrides Function Update(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean

            If MyBase.Update(domainObj) Then

                Dim taskObj As Task = domainObj
                Dim r As DataSet = storage.ExecuteCommand("sp_GetTaskAssignees", taskObj.TaskID)
                ' The array is sized to the row count. With no rows the upper bound is -1, which
                ' gives an empty array.
                Dim assignees(r.Tables(0).Rows.Count - 1) As Integer
                Dim row As DataRow
                Dim i As Integer
                For Each row In r.Tables(0).Rows
                    assignees(i) = row("UserID")
                    i += 1
                Next
                Dim ToRemove As String = ""
                Dim delid As Integer
                ' Every stored assignee that is absent from the object's Assignees is queued for
                ' deletion.
                For Each delid In assignees
                    If Not taskObj.Assignees.Exists(delid) Then
                        ToRemove &= delid.ToString() & ","
                    End If
                Next
                If ToRemove <> "" Then
                    ' For example, stored IDs 4, 7 and 9 with only 7 still assigned build "4,9,",
                    ' and Left trims the trailing comma to "4,9".
                    ToRemove = Left(ToRemove, ToRemove.Length - 1)
                    storage.ExecuteCommand("sp_ExecuteNonQuery", "DELETE FROM TT_TaskAssignee WHERE UserID IN (" & ToRemove & ") AND TaskID=" & taskObj.TaskID)
                End If
                If taskObj.Assignees.Count > 0 Then
                    ToRemove = ""
                    ' Reads the assignees again so the list reflects the delete just made before
                    ' deciding which users to insert.
                    r = storage.ExecuteCommand("sp_GetTaskAssignees", taskObj.TaskID)
                    ReDim assignees(r.Tables(0).Rows.Count)
                    i = 0
                    For Each row In r.Tables(0).Rows
                        assignees(i) = row("UserID")
                        i += 1
                    Next
                    Dim item As User
                    For Each item In taskObj.Assignees
                        ' A row is inserted only for users not found among the stored IDs, so
                        ' existing assignments are not duplicated.
                        If Not hasID(item.UserID, assignees) Then
                            storage.ExecuteCommand("sp_ExecuteNonQuery", "INSERT INTO TT_TaskAssignee(TaskID, UserID) VALUES(" & taskObj.TaskID.ToString() & "," & item.UserID.ToString() & ")")
                        End If
                    Next
                End If

                ' Cached User references are flushed whether or not any row changed.
                taskObj.FlushRefCache(GetType(User))
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns Nothing on any failure, so callers must check for Nothing before reading tables.
        ''' GetTaskDatesWithAssignees below follows the same contract.
        ''' </summary>
        Public Function GetTaskDates(ByVal TaskIDS As Object, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal projID As Integer) As DataSet

            Try
                Return CType(storage.ExecuteCommand("sp_GetTaskDates", TaskIDS, dateFrom, dateTo, projID), DataSet)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function GetTaskDatesWithAssignees(ByVal TaskIDS As Object, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal projID As Integer) As DataSet

            Try
                Return CType(storage.ExecuteCommand("sp_GetTaskDatesWithAssignees", TaskIDS, dateFrom, dateTo, projID), DataSet)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike the two methods above, exceptions propagate here, and only the first table is
        ''' returned.
        ''' </summary>
        Public Function GetTaskDatesPerUser(ByVal userID() As Integer, ByVal dateFrom As Date, ByVal dateTo As Date, ByVal projectID As Integer) As DataTable
            Return CType(storage.ExecuteCommand("sp_GetTaskDatesPerUser", userID, dateFrom, dateTo, projectID), DataSet).Tables(0)
        End Function


        ''' <summary>
        ''' Depth-first walk of aobjTask.Tasks. Each direct child is added unless already present,
        ''' and its descendants from the recursive call are appended after it, so each child is
        ''' followed by its subtree. Recursion stops at a task whose Tasks list is empty, because
        ''' the loop then does not run.
        ''' </summary>
        Public Shared Function GetAllSubTasks(ByRef aobjTask As Task) As ArrayList

            ''Get All subtasks of aobjTask and return a Task Arraylist
            Dim subTasks As TaskCollection
            Dim tasksColl As TaskCollection
            tasksColl = aobjTask.Tasks

            subTasks = New TaskCollection

            Dim i As Integer
            For i = 0 To tasksColl.Count - 1
                If Not subTasks.Contains(tasksColl.Item(i)) Then
                    subTasks.Add(tasksColl.Item(i))
                End If
                subTasks.AddRange(DACTasks.GetAllSubTasks(tasksColl.Item(i)))
            Next

            Return subTasks

        End Function

        ''' <summary>
        ''' Subtasks are deleted first, so the base delete of this task runs only after all nested
        ''' tasks are gone.
        ''' </summary>
        Public Overrides Function Delete(ByRef domainObj As IDomainObject) As Boolean
            Dim taskObj As Task
            taskObj = CType(domainObj, Task)
            DeleteSubTasks(taskObj)
            Return MyBase.Delete(domainObj)
        End Function

        ''' <summary>
        ''' Collects the TaskID of every nested task found by GetAllSubTasks and deletes them all in
        ''' a single DeleteTasks call.
        ''' </summary>
        Private Sub DeleteSubTasks(ByVal aobjTask As Task)

            Dim taskIDs As New ArrayList
            Dim subTasks As TaskCollection
            subTasks = DACTasks.GetAllSubTasks(aobjTask)
            Dim taskObj As Task
            For Each taskObj In subTasks
                taskIDs.Add(taskObj.TaskID)
            Next


            DeleteTasks(CType(taskIDs.ToArray(GetType(Integer)), Integer()))

        End Sub

        Public Sub DeleteTasks(ByVal taskIDs() As Integer)
            ' A null or empty array returns without calling the store, so a task with no subtasks
            ' issues no delete command.
            If taskIDs Is Nothing OrElse taskIDs.Length = 0 Then Return
            storage.ExecuteCommand("sp_DeleteTasks", taskIDs)
        End Sub

        Public Function GetTaskListByIDsAndType(ByVal idList() As Integer, ByVal taskType As Task.TaskTypeEnum, ByVal showCompleted As Boolean) As DataTable

            ' The task type enum is inlined as its integer value. The ? is filled with the whole
            ' idList array as a single parameter.
            Dim cmd As String = "SELECT * FROM vwTaskAssignee WHERE TaskID IN ? AND TaskType = " & Convert.ToInt32(taskType).ToString()
            If Not showCompleted Then
                cmd &= " AND TreatAsCompleted = 0"
            End If
            Return CType(storage.ExecuteCommand("TextCommand", cmd, New Object() {idList}), DataSet).Tables(0)
        End Function

        Public Function permRequestBugList(ByVal projectIDs() As Integer, ByVal specificProjectId As Integer, ByVal forUserId As Integer, ByVal showCompletedTasks As Boolean) As DataSet


            Dim cmd As String
            Dim ds As DataSet
            ' A nonzero forUserId converts to True and switches the source to ep_requestOwnTasks
            ' for that user, while 0 queries vwTasks_Lite across all users. Both sources restrict
            ' rows to ProjectID IN the projectIDs list.
            If forUserId Then
                cmd = "SELECT * FROM ep_requestOwnTasks(" & forUserId & ", 2) WHERE ProjectID IN ?"
            Else
                cmd = "SELECT * FROM vwTasks_Lite WHERE ProjectID IN ? AND TaskType = 2"
            End If

            If Not showCompletedTasks Then
                cmd &= " AND TreatAsCompleted <> 1"
            End If

            ' With specificProjectId 0 only the list filter applies. Otherwise the extra ProjectID
            ' = ? condition narrows the result to that one project, and the values are passed in
            ' the same order as the ? marks, with the list first.
            If specificProjectId = 0 Then
                ds = storage.ExecuteCommand("TextCommand", cmd, New Object() {projectIDs})
            Else
                cmd &= " AND ProjectID = ?"
                ds = storage.ExecuteCommand("TextCommand", cmd, New Object() {projectIDs, specificProjectId})
            End If

            Return ds
        End Function

        ''' <summary>
        ''' Built the same way as permRequestBugList, with type code 3 in place of 2.
        ''' </summary>
        Public Function permRequestRequestList(ByVal projectIDs() As Integer, ByVal specificProjectId As Integer, ByVal forUserId As Integer, ByVal showCompletedTasks As Boolean) As DataSet


            Dim cmd As String
            Dim ds As DataSet
            If forUserId Then
                cmd = "SELECT * FROM ep_requestOwnTasks(" & forUserId & ", 3) WHERE ProjectID IN ?"
            Else
                cmd = "SELECT * FROM vwTasks_Lite WHERE ProjectID IN ? AND TaskType = 3"
            End If

            If Not showCompletedTasks Then
                cmd &= " AND TreatAsCompleted <> 1"
            End If

            If specificProjectId = 0 Then
                ds = storage.ExecuteCommand("TextCommand", cmd, New Object() {projectIDs})
            Else
                cmd &= " AND ProjectID = ?"
                ds = storage.ExecuteCommand("TextCommand", cmd, New Object() {projectIDs, specificProjectId})
            End If

            Return ds
        End Function

        Public Function GetExtentedTaskData(ByVal taskID As Integer) As DataTable
            ' Returns the first table of a parameterised select on vwTasks for a single TaskID.
            Return CType(storage.ExecuteCommand("TextCommand", "SELECT * FROM vwTasks WHERE TaskID = ?", New Object() {taskID}), DataSet).Tables(0)
        End Function

    End Class

End Namespace
