' Reads and writes notification data tied to NF_Notifications and its respondent and detail
' records, all through stored procedures on one shared storage proxy. Read methods return the
' first table of the result as is. The two Update methods load what is already recorded for a
' notification and compare it with the Respondents or Actions on the Notification object. They
' then call the matching Delete method for stale entries before the Add method for new ones. Each
' Add and Delete method makes one procedure call per collection item, so an empty collection
' causes no calls.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Activator

Namespace Operations
Public Class DACNotifications
	Inherits Solvetix.Core.Mapping.MapperBase

	Private Shared ReadOnly storage As StorageProxy  = StorageProxy.Storage

#Region " Generated code "
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.NotificationCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Notification"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "NotificationID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "NF_Notifications"
            End Get
        End Property
#End Region

	Public Function GetNotificationForProject(ByVal projectID As Integer) As DataTable
		Dim ds As DataSet
		' The returned object is assigned to a DataSet without an explicit cast, so the conversion
		' is checked only at run time.
		ds = storage.ExecuteCommand("sp_GetNotificationsForProject", projectID)
		Return ds.Tables(0)
	End Function

    Public Function GetNotificationForProjectByAction(ByVal projectID As Integer, ByVal action As Action) As DataTable
        Dim ds As DataSet
        ' The action's operation is sent as its string form together with its target, not as the
        ' action ID.
        ds = storage.ExecuteCommand("sp_GetNotificationsForProjectByAction", projectID, action.Operation.ToString(), action.Target)
        Return ds.Tables(0)
    End Function

	Public Function GetAdditionalRespondentsForNotification(ByVal notificationID As Integer) As DataTable
		Dim ds As DataSet
		ds = storage.ExecuteCommand("sp_GetAdditionalRespondents", notificationID)
		Return ds.Tables(0)
	End Function

    Public Function GetNotificationDetails(ByVal notificationID As Integer) As DataTable
        Dim ds As DataSet
        ds = storage.ExecuteCommand("sp_GetNotificationDetails", notificationID)
        Return ds.Tables(0)
    End Function

    Public Sub AddNotificationUsers(ByVal notificationID As Integer, ByVal users As UserCollection)
        For Each usr As User In users
            storage.ExecuteCommand("sp_AddRespondent", notificationID, usr.UserID)
        Next
    End Sub

    Public Sub AddNotificationDetails(ByVal notification As Notification, ByVal actions As ActionCollection)
        For Each action As Action In actions
            ' Every detail row gets the notification ID and action ID plus two empty strings;
            ' nothing else from the action is stored.
            storage.ExecuteCommand("sp_AddNotificationDetails", notification.NotificationID, action.ActionID, String.Empty, String.Empty)
        Next
    End Sub

    ''' <summary>
    ''' Example: recorded respondents 1, 2, 3 and current Respondents 2, 3, 4 give deletedUsers {1}
    ''' and newUsers {4}. sp_DeleteNotificationUsers then runs once for user 1 and sp_AddRespondent
    ''' once for user 4. Nested loops make the work grow with recorded count times current count.
    ''' </summary>
    Public Sub UpdateNotificationUsers(ByVal notification As Notification)
        'determine difference between current list of users and list of already added users
        'first, we will be deleting those ones that must be deleted, then adding new ones
        Dim newUsers, deletedUsers As New UserCollection
        Dim isFound As Boolean = False
        Dim dtRecordedUsers As DataTable = GetAdditionalRespondentsForNotification(notification.NotificationID)
        'step 1: check which users to DELETE
        For Each existingUserRow As DataRow In dtRecordedUsers.Rows
            isFound = False
            For Each crtUser As User In notification.Respondents
                If crtUser.UserID = existingUserRow("UserID") Then
                    isFound = True
                    Exit For
                End If
            Next
            If Not isFound Then
                'user not found among current users: must add it to list of users to DELETE
                Dim newUser As New User
                newUser.UserID = CInt(existingUserRow("UserID"))
                deletedUsers.Add(newUser)
            End If
        Next
        For Each crtUser As User In notification.Respondents
            isFound = False
            For Each existingUserRow As DataRow In dtRecordedUsers.Rows
                If existingUserRow("UserID") = crtUser.UserID Then
                    isFound = True
                    Exit For
                End If
            Next
            ' A user listed twice in Respondents but not yet recorded lands in newUsers twice, so
            ' the add call runs twice.
            If Not isFound Then
                'user not found among old recorded users: must add it
                newUsers.Add(crtUser)
            End If
        Next
        DeleteNotificationUsers(notification.NotificationID, deletedUsers)
        AddNotificationUsers(notification.NotificationID, newUsers)
    End Sub

    ''' <summary>
    ''' Uses the same two-pass difference as UpdateNotificationUsers, keyed on ActionID from the
    ''' recorded detail rows. For example, recorded actions 5, 7 and current actions 7, 9 delete 5
    ''' and add 9.
    ''' </summary>
    Public Sub UpdateNotificationDetails(ByVal notification As Notification)
        'determine difference between current list of details and list of already added details
        'first, we will be deleting those ones that must be deleted, then adding new ones
        Dim newDetails, deletedDetails As New ActionCollection
        Dim isFound As Boolean = False
        Dim dtRecordedDetails As DataTable = GetNotificationDetails(notification.NotificationID)
        'step 1: check which details to DELETE
        For Each recordedDetailRow As DataRow In dtRecordedDetails.Rows
            isFound = False
            For Each currentAction As Action In notification.Actions
                If currentAction.ActionID = recordedDetailRow("ActionID") Then
                    isFound = True
                    Exit For
                End If
            Next
            If Not isFound Then
                'detail not found among current details: must add it to list of details to DELETE
                Dim newDetail As New Action
                ' The row value is assigned without CInt, unlike the user version, so it is
                ' converted at run time.
                newDetail.ActionID = recordedDetailRow("ActionID")
                deletedDetails.Add(newDetail)
            End If
        Next
        For Each currentAction As Action In notification.Actions
            isFound = False
            For Each recordedDetailRow As DataRow In dtRecordedDetails.Rows
                If currentAction.ActionID = recordedDetailRow("ActionID") Then
                    isFound = True
                    Exit For
                End If
            Next
            If Not isFound Then
                'detail not found among old recorded details: must add it TO BE ADDED
                newDetails.Add(currentAction)
            End If
        Next
        DeleteNotificationDetailsByAction(notification, deletedDetails)
        ' New details are written with the same two empty strings as any other
        ' AddNotificationDetails call.
        AddNotificationDetails(notification, newDetails)
    End Sub

	Public Sub DeleteNotificationUsers(ByVal notificationID As Integer, ByVal users As UserCollection)
		For Each usr As User In users
			storage.ExecuteCommand("sp_DeleteNotificationUsers", notificationID, usr.UserID)
		Next
	End Sub

    Public Sub DeleteNotificationDetailsByAction(ByVal notification As Notification, ByVal actions As ActionCollection)
        For Each action As Action In actions
            storage.ExecuteCommand("sp_DeleteNotificationDetailsByAction", notification.NotificationID, action.ActionID)
        Next
    End Sub

	''' <summary>
	''' Makes a single call with only the notification ID, whereas DeleteNotificationDetailsByAction
	''' makes one call per action.
	''' </summary>
	Public Sub DeleteNotificationDetails(ByVal notificationID As Integer)
		storage.ExecuteCommand("sp_DeleteNotificationDetails", notificationID)
	End Sub

End Class
End Namespace
