' Stores, updates and deletes message-board entries through a mapper taken from a registry, and
' after each successful change reports the old and new message to the shared link hub. Every Save
' or Delete result is checked, and any failure is wrapped in MessageServiceException, including
' the one raised by the check itself. The two list methods turn the caller's per-project view
' permissions into flags for stored procedures and turn the returned rows into Message objects
' with the same mapper.
Imports System.Collections
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.DataFacade
Imports ZalteRex.Common

Public Class MessageService
    Private Shared RM As IResourceProvider = Configuration.ResourceProvider
    Public Shared ReadOnly Property Mapper() As DACMsgBoard
        Get
            ' The mapper is looked up again on every access, keyed by the Message type, and the
            ' cast throws if the registered mapper is not a DACMsgBoard.
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Message)), DACMsgBoard)
        End Get
    End Property

    Public Sub New()

    End Sub

    Public Shared Sub PostMessage(ByVal loggedUser As User, ByRef msg As Message)
        Try

            ' Only an Insert result counts as success, so a message that is already stored and
            ' gets updated instead is reported as a failure.
            If MessageService.Mapper.Save(msg) <> Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Insert Then Throw New MessageServiceException

            ' An old value of Nothing tells listeners the message is new.
            Common.Link.Instance.OnChanged(loggedUser, Nothing, msg)
        Catch e As Exception
            Throw New MessageServiceException(e)
        End Try
    End Sub

    Public Shared Sub PostMessageToLinkedObject(ByVal loggedUser As User, ByRef msg As Message)
        Try
            If MessageService.Mapper.Save(msg) <> Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Insert Then Throw New MessageServiceException
            Common.Link.Instance.OnChanged(loggedUser, Nothing, msg)
        Catch e As Exception
            Throw New MessageServiceException(e)
        End Try
    End Sub

    Public Shared Sub UpdateMessage(ByVal loggedUser As User, ByRef msg As Message, ByRef old_msg As Message)

        Try

            ' Requiring an Update result means a message that has never been stored fails here
            ' instead of being inserted.
            If MessageService.Mapper.Save(msg) <> Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Update Then Throw New MessageServiceException
            Common.Link.Instance.OnChanged(loggedUser, old_msg, msg)

        Catch e As Exception
            Throw New MessageServiceException(e)
        End Try

    End Sub

    Public Shared Sub DeleteMessage(ByVal loggedUser As User, ByRef msg As Message)
        Try
            ' The message ID is read before Delete runs and then written onto the snapshot, so the
            ' change notification carries the deleted message's identifier whatever Clone copies.
            Dim old_msg As Message = CType(msg.Clone, Message)
            Dim i As Integer = msg.MessageID
            If Not MessageService.Mapper.Delete(msg) Then Throw New MessageServiceException
            old_msg.MessageID = i
            ' A new value of Nothing tells listeners the message was removed.
            Common.Link.Instance.OnChanged(loggedUser, old_msg, Nothing)
        Catch e As Exception

            Throw New MessageServiceException(e)
        End Try
    End Sub

    ''' <summary>
    ''' Each allowed project is sorted into at most one of two lists per item kind (tasks, bugs,
    ''' requests), and the "all" permission takes precedence over "own". For example, project 7 with
    ''' ViewAllTasks and ViewOwnBugs goes into aid and ab_own only.
    ''' </summary>
    Public Shared Function RequestRecentList(ByVal loggedUser As Entities.User, ByVal startDate As Date, ByVal endDate As Date) As MessageCollection
        Dim set_all_task As PermissionSet
        Dim ds_prm As DataSet = PermissionService.GetAllowedProjectsWithPermissions(loggedUser)
        Dim userID As Integer = loggedUser.UserID

        Dim pid As Object
        Dim ds As New DataSet


        Dim aid As New ArrayList
        Dim aid_own As New ArrayList
        Dim ab As New ArrayList
        Dim ab_own As New ArrayList
        Dim ar As New ArrayList
        Dim ar_own As New ArrayList

        For Each dr As DataRow In ds_prm.Tables(0).Rows
            set_all_task = PermissionSet.FromXml(CStr(dr("Security")))
            Dim all_task As Boolean = set_all_task.GetPermission("ViewAllTasks")
            Dim own_task As Boolean = set_all_task.GetPermission("ViewOwnTasks")
            Dim all_bug As Boolean = set_all_task.GetPermission("ViewAllBugs")
            Dim own_bug As Boolean = set_all_task.GetPermission("ViewOwnBugs")
            Dim all_request As Boolean = set_all_task.GetPermission("ViewAllRequests")
            Dim own_request As Boolean = set_all_task.GetPermission("ViewOwnRequests")
            pid = dr("ProjectID")
            If all_task Then
                aid.Add(pid)
            Else
                If own_task Then aid_own.Add(pid)
            End If

            If all_bug Then
                ab.Add(pid)
            Else
                If own_bug Then ab_own.Add(pid)
            End If


            If all_request Then
                ar.Add(pid)
            Else
                If own_request Then ar_own.Add(pid)
            End If

        Next

        ' Six calls are made, each with exactly one flag set, in the order all tasks, own tasks,
        ' all bugs, own bugs, all requests, own requests, and each gets its matching project list.
        ' Empty lists are still sent, and all results are merged into one DataSet.
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, aid.ToArray(), True, False, False, False, False, False, userID))
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, aid_own.ToArray(), False, True, False, False, False, False, userID))
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, ab.ToArray(), False, False, True, False, False, False, userID))
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, ab_own.ToArray(), False, False, False, True, False, False, userID))
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, ar.ToArray(), False, False, False, False, True, False, userID))
        ds.Merge(StorageProxy.Storage.ExecuteCommand("sp_GetRecentMessages", startDate, endDate, ar_own.ToArray(), False, False, False, False, False, True, userID))

        Dim col As New MessageCollection
        ' Only the first table of the merged set is read, and an empty collection is returned when
        ' no call produced a table.
        If ds.Tables.Count <> 0 Then
            For Each Row As DataRow In ds.Tables(0).Rows
                col.Add(Mapper.CreateObject(Row))
            Next
        End If
        Return col
    End Function

    Public Shared Function GetMessagesForProject(ByVal proj As Project, ByVal loggedUser As User) As MessageCollection
        Dim ds As DataSet
        Dim userID As Integer = loggedUser.UserID
        ' For a single project the six permission flags are passed straight to one stored
        ' procedure instead of being grouped by project.
        Dim set_for_project As PermissionSet = PermissionService.SafeGetUserSecurityForProject(loggedUser, proj)

        Dim all_task As Boolean = set_for_project.GetPermission("ViewAllTasks")
        Dim own_task As Boolean = set_for_project.GetPermission("ViewOwnTasks")
        Dim all_bug As Boolean = set_for_project.GetPermission("ViewAllBugs")
        Dim own_bug As Boolean = set_for_project.GetPermission("ViewOwnBugs")
        Dim all_request As Boolean = set_for_project.GetPermission("ViewAllRequests")
        Dim own_request As Boolean = set_for_project.GetPermission("ViewOwnRequests")
        ds = CType(StorageProxy.Storage.ExecuteCommand("sp_GetProjectMessages", proj.ProjectID, all_task, own_task, all_bug, own_bug, all_request, own_request, userID), DataSet)
        Dim col As New MessageCollection
        ' A null result from the storage call yields an empty collection rather than an error.
        If ds IsNot Nothing Then
            If ds.Tables.Count <> 0 Then
                For Each Row As DataRow In ds.Tables(0).Rows
                    col.Add(Mapper.CreateObject(Row))
                Next
            End If
        End If
        Return col
    End Function

End Class
