' Turns entity change events into email notifications and manages the stored notification rules. A
' single lazily created instance attaches Notify to Link.Instance.Changed in its constructor and
' detaches it on Dispose. For each change, SetStartingDefinition works out the entity, project,
' action list and assigned users. Notify then loads the project's enabled notifications per
' action, BuildListOfRespondents fills their recipients, and each mail is sent on its own thread.
' The remaining methods map notification and action rows from the DAC mappers into collections,
' and insert, update or delete notifications together with their detail and user records.
Option Explicit On

Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.Operations
Imports Solvetix.Core.Mapping
Imports Solvetix.Core
Imports ZalteRex.Common
Imports ZalteRex.Templates

''' <summary>
''' Raised by the notification service; both constructors use the same fixed message, and the second
''' also keeps the original exception as the inner one.
''' </summary>
Public Class NotificationServiceException
    Inherits EPException
    Public Sub New()
        MyBase.New("Error performing NotificationService operation")
    End Sub
    Public Sub New(ByVal inner As System.Exception)
        MyBase.New("Error performing NotificationService operation", inner)
    End Sub
End Class

Public Class NotificationService
    Implements IDisposable
    ''' <summary>
    ''' Holds the one instance whose constructor attaches Notify to the Changed event; it is created
    ''' on the first read of Instance.
    ''' </summary>
    Private Shared _instance As NotificationService

    ''' <summary>
    ''' Protected so callers go through Instance; construction is what wires the event handler, so
    ''' each instance created adds its own handler.
    ''' </summary>
    Protected Sub New()
        Subscribe()
    End Sub

    Public Shared ReadOnly Property Instance() As NotificationService
        Get
            If _instance Is Nothing Then _instance = New NotificationService()
            Return _instance
        End Get
    End Property
    Protected Sub Subscribe()
        ' A failure to attach is swallowed, leaving the instance alive but never receiving
        ' changes.
        Try
            AddHandler Common.Link.Instance.Changed, AddressOf Me.Notify
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub UnSubscribe()
        RemoveHandler Common.Link.Instance.Changed, AddressOf Me.Notify
    End Sub

    ''' <summary>
    ''' Dispose only detaches the handler; _instance is not reset, so Instance keeps returning the
    ''' same, now unsubscribed, object.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        UnSubscribe()
    End Sub

    ''' <summary>
    ''' Fetches the mapper registered for Notification on every access and casts it to
    ''' DACNotifications; all notification reads and writes below go through it.
    ''' </summary>
    Public Shared ReadOnly Property Mapper() As DACNotifications
        Get
            Return CType(MapperRegistry.GetMapper(GetType(Notification)), DACNotifications)
        End Get
    End Property

    Public Shared ReadOnly Property ActionMapper() As DACActions
        Get
            Return CType(MapperRegistry.GetMapper(GetType(Action)), DACActions)
        End Get
    End Property

    ' core
    Public Sub Notify(ByVal sender As Object, ByVal e As ChangedEventArgs)
        ' A change event with neither object carries nothing to compare, so it is ignored.
        If e.OldObject Is Nothing And e.NewObject Is Nothing Then Exit Sub
        ' Filled by SetStartingDefinition with the task's assignees (or the parent task's) and
        ' later merged into each notification's respondents.
        Dim usersForNotification As New UserCollection
        Dim projectID As Integer = -1
        Dim changeData As New Hashtable

        ' Every exception inside is discarded, so notification failures never propagate to the
        ' code that raised Changed.
        Try
            Dim startingEntity As Entity
            Dim startingActions As ActionCollection

            ' All outputs come back ByRef. When the edit comparison yields 0, or the entity has no
            ' Project property, projectID stays -1 and the check below ends the call.
            SetStartingDefinition(e, startingEntity, startingActions, projectID, usersForNotification, changeData)
            If projectID = -1 Then Exit Sub 'we won't notify entities that are not in any project

            ' Only its count is used, as a gate before querying per action.
            Dim allNotificationsForProject As NotificationCollection = GetNotificationsForProject(projectID)
            If allNotificationsForProject.Count > 0 Then
                For Each action As Action In startingActions
                    ' True restricts the query to enabled rules; each action is queried
                    ' separately, so one change can send several mails, e.g. Complete and
                    ' AddComment for the same task edit.
                    Dim enabledNotificationsForProjectByAction As NotificationCollection = GetEnabledNotificationsForProjectByAction(projectID, action, True)

                    If enabledNotificationsForProjectByAction Is Nothing Or enabledNotificationsForProjectByAction.Count = 0 Then Continue For ' no action with notifications for current project

                    For Each notification As Notification In enabledNotificationsForProjectByAction
                        BuildListOfRespondents(notification, usersForNotification)
                        If notification.Respondents.Count > 0 Then
                            ' A message is built per notification from the old and new objects,
                            ' the triggering action and the collected change data.
                            Dim exp = New XSLTransformation
                            Dim message = exp.MessageGenerate(e.OldObject, e.NewObject, sender, action, changeData, True)
                            ' sender must be a User (or Nothing) for this cast; any other type
                            ' throws, and the outer Catch drops the rest of the notification run.
                            Dim mi As New MailInfo(CType(sender, User), message, notification.Respondents, True)
                            ' Sending runs on its own thread so the event raiser is not blocked by
                            ' mail delivery; exceptions thrown inside Send stay on that thread and
                            ' are not seen by the Catch here.
                            Dim thr As New Threading.Thread(AddressOf mi.Send)
                            thr.Start()
                        End If
                    Next
                Next
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Derives from one change event the entity to report on, the actions it represents, its
    ''' project and the users to notify. Edit, Add and Delete are told apart by which of the two
    ''' objects is present.
    ''' </summary>
    Private Sub SetStartingDefinition(ByVal e As ChangedEventArgs,
    ByRef startingEntity As Entity,
    ByRef startingActions As ActionCollection,
    ByRef projectID As Integer,
    ByRef assignees As UserCollection,
    ByRef additionalData As Hashtable)

        Dim changedProperty As Integer
        Dim changeOperation As Operation
        If Not (e.OldObject Is Nothing Or e.NewObject Is Nothing) Then
            ' The comparison result is read as bit flags: 1 general change, 4 assignees, 8
            ' completion. For example 13 (8+4+1) can yield Complete, AddComment and Edit. Add
            ' and Delete leave it 0.
            changedProperty = Math.Abs((CType(e.OldObject, Entity)).CompareTo(e.NewObject))
            ' Nothing changed: returns before startingEntity, startingActions or projectID are
            ' set, which Notify then treats as an entity with no project.
            If changedProperty = 0 Then Exit Sub
            startingEntity = CType(e.NewObject, Entity)
            changeOperation = Operation.Edit
        ElseIf e.OldObject Is Nothing Then
            startingEntity = CType(e.NewObject, Entity)
            changeOperation = Operation.Add
        ElseIf e.NewObject Is Nothing Then
            startingEntity = CType(e.OldObject, Entity)
            changeOperation = Operation.Delete
        End If

        startingActions = New ActionCollection

        SetProjectID(startingEntity, projectID)

        ' A TaskStatus property marks the entity as a Task; the casts below rely on that.
        Dim taskStatus As Reflection.PropertyInfo = startingEntity.GetType().GetProperty("TaskStatus")
        If taskStatus IsNot Nothing Then 'if next property is filled the starting entity is Task 
            Dim taskType As Task.TaskTypeEnum = CType(startingEntity, Task).TaskType
            Dim currentStatus As Status = CType(startingEntity, Task).TaskStatus
            Dim notifyOnComplete As Boolean = Not (changedProperty And 8) = 0
            Dim notifyOnComment As Boolean = Not (changedProperty And 4) = 0
            Dim notifyOnUpdate As Boolean = False

            If changeOperation = Operation.Edit Then
                ' And binds tighter than Or: an update is reported when the general bit is set, or
                ' when the completion bit is set and the task was not just moved into a completed
                ' state. E.g. value 8 with old status open and new status completed gives False,
                ' so only Complete is added; moving from completed back to open gives True and
                ' adds Edit.
                notifyOnUpdate = Not (changedProperty And 1) = 0 Or notifyOnComplete And (Not currentStatus.TreatAsCompleted Or (CType(e.OldObject, Task)).TaskStatus.TreatAsCompleted)

                ' Complete is raised only when the new status counts as completed, so reopening a
                ' task never triggers it.
                If currentStatus.TreatAsCompleted And notifyOnComplete Then
                    startingActions.Add(New Action([Enum].GetName(GetType(Task.TaskTypeEnum), taskType), Operation.Complete))
                End If

                If notifyOnComment Then
                    startingActions.Add(New Action([Enum].GetName(GetType(Task.TaskTypeEnum), taskType), Operation.AddComment))
                End If
            End If
            ' Add and Delete always produce one action named after the task type; ToString gives
            ' the same name as GetName above for defined enum values.
            If notifyOnUpdate Or (Not changeOperation = Operation.Edit) Then startingActions.Add(New Action(CType(taskType, [Enum]).ToString(), changeOperation))
            ' Appends to the caller's collection, so Notify sees the task's assignees.
            assignees.AddRange((CType(startingEntity, Task)).Assignees)
        Else
            ' Non-task entities get one action targeted at their runtime type name; no Complete or
            ' AddComment split applies.
            startingActions.Add(New Action((CType(startingEntity, Entity)).GetType.Name, changeOperation))
            Dim parent As Reflection.PropertyInfo = startingEntity.GetType().GetProperty("Parent")
            If parent IsNot Nothing Then
                Dim parentEntity As Object = parent.GetValue(startingEntity, Nothing)
                ' Replaces the caller's collection with the parent task's own Assignees collection
                ' rather than copying it; the type check is exact, so a parent that is a Task
                ' subclass is skipped.
                If parentEntity IsNot Nothing AndAlso parentEntity.GetType() Is GetType(Task) Then assignees = CType(parentEntity, Task).Assignees
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads the Project property by reflection; entities without it leave projectID as passed in,
    ''' which for Notify is -1.
    ''' </summary>
    Private Sub SetProjectID(ByVal ent As Entity, ByRef projectID As Integer)
        Dim aProperty As Reflection.PropertyInfo = (ent).GetType().GetProperty("Project")
        If aProperty IsNot Nothing Then projectID = (CType(aProperty.GetValue(ent, Nothing), Project)).ProjectID
    End Sub

    ''' <summary>
    ''' Merges recipients into n.Respondents: all project members when ProjectMembers is set, then
    ''' the given assignees when AssignedUsers is set, skipping users the collection already
    ''' contains, so someone in both groups is added once.
    ''' </summary>
    Private Sub BuildListOfRespondents(ByRef n As Notification, ByVal assignes As UserCollection)
        If n.ProjectMembers Then
            Dim members As UserCollection = (CType(ProjectService.Mapper.Find(n.ProjectID), Project)).Members
            For Each member As User In members
                If Not n.Respondents.Contains(member) Then
                    n.Respondents.Add(member)
                End If
            Next
        End If
        If n.AssignedUsers Then
            For Each assignee As User In assignes
                If Not n.Respondents.Contains(assignee) Then
                    n.Respondents.Add(assignee)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Maps rows into notifications, copying only the ID, the project, the two recipient flags and
    ''' Title; Enabled, Actions, Message and Subject stay as a new Notification has them. Any
    ''' failure is rethrown as NotificationServiceException without the original exception.
    ''' </summary>
    Public Function GetNotificationsForProjectByAction(ByVal projectID As Integer, ByVal action As Action) As NotificationCollection
        Try ' get all Notifications
            Dim dt As DataTable = Mapper.GetNotificationForProjectByAction(projectID, action)
            Dim n As NotificationCollection = New NotificationCollection
            Dim a As Notification
            For Each dr As DataRow In dt.Rows
                a = New Notification
                a.NotificationID = CType(dr("NotificationID"), Integer)
                a.ProjectID = CType(dr("ProjectID"), Integer)
                a.ProjectMembers = CType(dr("ProjectMembers"), Boolean)
                a.AssignedUsers = CType(dr("AssignedUsers"), Boolean)
                a.Title = CType(dr("Title"), String)
                n.Add(a)
            Next
            Return n
        Catch ex As Exception
            Throw New NotificationServiceException()
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as above over all of the project's notifications, regardless of action.
    ''' </summary>
    Public Function GetNotificationsForProject(ByVal projectID As Integer) As NotificationCollection
        Try ' get all Notifications
            Dim dt As DataTable = Mapper.GetNotificationForProject(projectID)
            Dim n As NotificationCollection = New NotificationCollection
            Dim a As Notification
            For Each dr As DataRow In dt.Rows
                a = New Notification
                a.NotificationID = CType(dr("NotificationID"), Integer)
                a.ProjectID = CType(dr("ProjectID"), Integer)
                a.ProjectMembers = CType(dr("ProjectMembers"), Boolean)
                a.AssignedUsers = CType(dr("AssignedUsers"), Boolean)
                a.Title = CType(dr("Title"), String)
                n.Add(a)
            Next
            Return n
        Catch ex As Exception
            Throw New NotificationServiceException()
        End Try
    End Function

    ''' <summary>
    ''' Filters the mapper's table through its DefaultView; the Boolean concatenates to "Enabled =
    ''' True" or "Enabled = False". Unlike the unfiltered readers, errors here are not wrapped.
    ''' </summary>
    Public Function GetEnabledNotificationsForProjectByAction(ByVal projectID As Integer, ByVal action As Action, ByVal enabled As Boolean) As NotificationCollection
        Dim dt As DataTable = Mapper.GetNotificationForProjectByAction(projectID, action)
        dt.DefaultView.RowFilter = "Enabled = " & enabled
        Dim n As New NotificationCollection
        Dim a As Notification
        For Each drv As DataRowView In dt.DefaultView
            a = New Notification
            a.NotificationID = CType(drv("NotificationID"), Integer)
            a.ProjectID = CType(drv("ProjectID"), Integer)
            a.ProjectMembers = CType(drv("ProjectMembers"), Boolean)
            a.AssignedUsers = CType(drv("AssignedUsers"), Boolean)
            a.Title = CType(drv("Title"), String)
            n.Add(a)
        Next
        Return n
    End Function

    ''' <summary>
    ''' Project-wide counterpart of the method above, with the same filter and mapping.
    ''' </summary>
    Public Function GetEnabledNotificationsForProject(ByVal projectID As Integer, ByVal enabled As Boolean) As NotificationCollection
        Dim dt As DataTable = Mapper.GetNotificationForProject(projectID)
        dt.DefaultView.RowFilter = "Enabled = " & enabled
        Dim n As New NotificationCollection
        Dim a As Notification
        For Each drv As DataRowView In dt.DefaultView
            a = New Notification
            a.NotificationID = CType(drv("NotificationID"), Integer)
            a.ProjectID = CType(drv("ProjectID"), Integer)
            a.ProjectMembers = CType(drv("ProjectMembers"), Boolean)
            a.AssignedUsers = CType(drv("AssignedUsers"), Boolean)
            a.Title = CType(drv("Title"), String)
            n.Add(a)
        Next
        Return n
    End Function

    Public Function GetAllActions() As ActionCollection
        Dim dt As DataTable = ActionMapper.GetAllActions()
        Dim a As New ActionCollection
        Dim ac As Action
        For Each dr As DataRow In dt.Rows
            ac = New Action
            ac.ActionID = dr("ActionID")
            ' Operation is stored as text; it is trimmed and parsed case-insensitively, so " edit
            ' " becomes Operation.Edit, while an unknown name throws ArgumentException.
            ac.Operation = CType([Enum].Parse(GetType(Operation), CType(dr("Operation"), String).Trim, True), Operation)
            ac.Target = CType(dr("Target"), String)
            a.Add(ac)
        Next
        Return a
    End Function

    Public Function AddNewNotification(ByVal notification As Notification) As Notification
        ' Unpacks the entity into the field-level overload, which builds a fresh Notification, so
        ' the passed object itself is not saved.
        Return AddNewNotification(notification.ProjectID, notification.ProjectMembers, notification.AssignedUsers, notification.Enabled, notification.Title, notification.Actions, notification.Respondents, notification.Message, notification.Subject)
    End Function

    Public Function AddNewNotification(ByVal projectID As Integer, ByVal projectMembers As Boolean, ByVal assignedUsers As Boolean, ByVal enabled As Boolean, ByVal title As String, ByVal actions As ActionCollection, ByVal respondents As UserCollection, Optional ByVal message As String = Nothing, Optional ByVal subject As String = Nothing)
        Dim n As New Notification
        With n
            .ProjectID = projectID
            .ProjectMembers = projectMembers
            .AssignedUsers = assignedUsers
            .Enabled = enabled
            .Title = title
            .Actions = actions
            .Respondents = respondents
            .Message = message
            .Subject = subject
        End With
        Try
            ' The save has to report an insert; the detail and user rows are written only after
            ' it, using n.NotificationID. The exception thrown on any other result is caught below
            ' and wrapped again as the inner exception.
            Dim saveResult As MapperBase.SaveResultEnum = Mapper.Save(n)
            If saveResult <> MapperBase.SaveResultEnum.Insert Then Throw New NotificationServiceException
            'databasecopy input
            Mapper.AddNotificationDetails(n, n.Actions)
            Mapper.AddNotificationUsers(n.NotificationID, n.Respondents)
            ' Cached items are cleared only once all three writes have succeeded.
            Common.Configuration.CacheProvider.CleanupCachedItems()
            Return n
        Catch ex As Exception
            Throw New NotificationServiceException(ex)
        End Try
    End Function

    Public Function UpdateNotification(ByVal notification As Notification) As Notification
        Return UpdateNotification(notification.NotificationID, notification.ProjectID, notification.ProjectMembers, notification.AssignedUsers, notification.Enabled, notification.Title, notification.Actions, notification.Respondents, notification.Message, notification.Subject)
    End Function

    Public Function UpdateNotification(ByVal notificationID As Integer, ByVal projectID As Integer, ByVal projectMembers As Boolean, ByVal assignedUsers As Boolean, ByVal enabled As Boolean, ByVal title As String, ByVal actions As ActionCollection, ByVal respondents As UserCollection, Optional ByVal message As String = Nothing, Optional ByVal subject As String = Nothing) As Notification
        Try
            ' Loads the stored notification and overwrites every field, so any argument left
            ' Nothing replaces the stored value.
            Dim n As Notification = CType(Mapper.Find(notificationID), Notification)
            Dim nOld As Notification = CType(n.Clone(), Notification)
            With n
                .NotificationID = notificationID
                .ProjectID = projectID
                .ProjectMembers = projectMembers
                .AssignedUsers = assignedUsers
                .Enabled = enabled
                .Title = title
                .Actions = actions
                .Respondents = respondents
                .Message = message
                .Subject = subject
            End With

            Dim saveResult As MapperBase.SaveResultEnum = Mapper.Save(n)
            ' Only a result of Update counts as success; detail and user rows are rewritten after
            ' the main row.
            If saveResult <> MapperBase.SaveResultEnum.Update Then Throw New NotificationServiceException
            'databasecopy input
            Mapper.UpdateNotificationDetails(n)
            Mapper.UpdateNotificationUsers(n)
            Return n
        Catch ex As Exception
            Throw New NotificationServiceException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Removes the dependent detail and user rows first, then the notification itself; the
    ''' respondents of the loaded notification tell the mapper which user rows to delete.
    ''' </summary>
    Public Sub DeleteNotification(ByRef notificationID As Integer)
        Try
            Dim n As Notification = CType(Mapper.Find(notificationID), Notification)
            Mapper.DeleteNotificationDetails(notificationID)
            Mapper.DeleteNotificationUsers(notificationID, n.Respondents)
            ' A False result from Delete is turned into an exception, which the Catch wraps again;
            ' the cache is cleared only on success.
            If Mapper.Delete(n) Then
                Common.Configuration.CacheProvider.CleanupCachedItems()
            Else
                Throw New NotificationServiceException()
            End If
        Catch ex As Exception
            Throw New NotificationServiceException(ex)
        End Try
    End Sub
End Class

''' <summary>
''' Message-service counterpart of NotificationServiceException, derived from ServiceException with
''' its own fixed message.
''' </summary>
Public Class MessageServiceException
    Inherits ServiceException
    Public Sub New()
        MyBase.New("Error performing message service operation")
    End Sub
    Public Sub New(ByVal inner As System.Exception)
        MyBase.New("Error performing message service operation", inner)
    End Sub
End Class
