Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

'''	<summary>
'''	Retireves all saved to db notifications for a specific project.
'''	<b>Params:</b>
'''			<i>ProjectID</i> id of the project, which notifications are retireved
'''	 <i>Operation</i> the operation, which triggers the target action
'''	 <i>Target</i> the target action
''' <b>Returns: </b> The retrieved objects as a dataset, returns bool False on failure.
'''	</summary>
Public Class sp_GetNotificationsForProjectByAction

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetNotificationsForProjectByAction")
    End Sub

    ''' <summary>
    ''' Params holds the project ID, operation and target, in that order. DISTINCT keeps each
    ''' notification once when several of its details point to actions with the same operation and
    ''' target.
    ''' </summary>
    Private Sub GetNotificationsForProjectByAction() Handles MyBase.OnExecute
        ' PM and AU are returned as ProjectMembers and AssignedUsers, and callers read those
        ' names.
        Dim Query As String = "SELECT DISTINCT n.NotificationID AS NotificationID, n.ProjectID AS ProjectID, n.PM AS ProjectMembers, n.AU AS AssignedUsers, n.Title as Title, n.Enabled AS Enabled FROM NF_Notifications n INNER JOIN NF_NotificationDetails nd ON n.NotificationID = nd.NotificationID INNER JOIN NF_Actions a ON nd.ActionID = a.ActionID WHERE (n.ProjectID = ?) AND (a.Operation = ?) AND (a.Target = ?)"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

'''	<summary>
'''	Retireves all saved to db notifications for a specific project.
'''	<b>Params:</b>
'''			<i>0</i> id of the project, which notifications are retireved
''' <b>Returns: </b> The retrieved objects as a dataset, returns bool False on failure.
'''	</summary>
Public Class sp_GetNotificationsForProject

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetNotificationsForProject")
    End Sub

    ''' <summary>
    ''' Params holds only the project ID. Every notification of the project is returned, whether
    ''' enabled or not.
    ''' </summary>
    Private Sub GetNotificationsForProject() Handles MyBase.OnExecute
        Dim Query As String = "SELECT DISTINCT NotificationID AS NotificationID, ProjectID AS ProjectID, PM AS ProjectMembers, AU AS AssignedUsers, Title as Title, Enabled FROM  NF_Notifications WHERE ProjectID = ? ;"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

'''	<summary>
'''	Retireves notifications saved to db for a specific project and action.
'''	<b>Params:</b>
'''			<i>0</i> id of the project, which notifications are retireved
''' <i>1</i> the operation, which triggers the target action
''' <i>2</i> the target action
''' <b>Returns: </b> The retrieved objects as a dataset, returns bool False on failure.
'''	</summary>
Public Class sp_GetNotificationsByAction

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetNotificationsForProjectByAction")
    End Sub

    Private Sub GetNotificationsForProjectByAction() Handles MyBase.OnExecute
        Dim Query As String = "SELECT DISTINCT n.NotificationID AS NotificationID, n.ProjectID AS ProjectID, n.PM AS ProjectMembers, n.AU AS AssignedUsers, n.Title AS Title, n.Enabled as Enabled FROM NF_Notifications n INNER JOIN NF_NotificationDetails nd ON n.NotificationID = nd.NotificationID INNER JOIN NF_Actions a ON nd.ActionID = a.ActionID WHERE (n.ProjectID = ?) AND (a.Operation = ?) AND (a.Target = ?)"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_GetNotificationDetails

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetNotificationDetails")
    End Sub

    ''' <summary>
    ''' Params holds the notification ID. Each row is one action of the notification, with its
    ''' subject and message.
    ''' </summary>
    Private Sub GetNotificationDetails() Handles MyBase.OnExecute
        Dim Query As String = "SELECT DISTINCT NotificationID, ActionID, Subject, Message FROM NF_NotificationDetails WHERE NotificationID = ? ;"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_GetAllActions

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetAllActions")
    End Sub

    ''' <summary>
    ''' Lists every operation and target pair in NF_Actions.
    ''' </summary>
    Private Sub GetActions() Handles MyBase.OnExecute
        Dim Query As String = "SELECT DISTINCT ActionID, Operation, Target FROM NF_Actions;"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

''' <summary>
''' Returns the users added as extra recipients of a notification. Params holds the notification ID.
''' SELECT * returns the columns of both tables, so UserID appears twice.
''' </summary>
Public Class sp_GetAdditionalRespondents

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetAdditionalRespondent")
    End Sub

    Private Sub GetAdditionalRespondents() Handles MyBase.OnExecute
        Dim Query As String = "SELECT * FROM TT_Users AS u INNER JOIN NF_NotificationUsers AS nu ON (nu.UserID = u.UserID) WHERE nu.NotificationID = ?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_GetActionsForNotification

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetActionsForNotification")
    End Sub

    ''' <summary>
    ''' Params holds the notification ID. DISTINCT lists an action once even if the notification has
    ''' several details for it.
    ''' </summary>
    Private Sub GetActions() Handles MyBase.OnExecute
        Dim Query As String = "SELECT DISTINCT a.ActionID, a.Operation, a.Target FROM NF_Notifications AS n INNER JOIN NF_NotificationDetails AS nd ON (n.NotificationID = nd.NotificationID) INNER JOIN NF_Actions AS a ON (a.ActionID = nd.ActionID) WHERE (n.NotificationID = ? );"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

'''	<summary>
'''	Deletes additional respondents for a notification to be send on the addidional respondent entry.
'''	<b>Params:</b>
'''		<i>0</i> NotificationID
''' <i>1</i> The userID of the CC.
'''	</summary>
Public Class sp_DeleteNotificationUsers

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_DeleteNotificationUsers")
    End Sub

    ''' <summary>
    ''' Removes one user from the extra recipients of a notification. Params holds the notification
    ''' ID, then the user ID.
    ''' </summary>
    Private Sub DeleteNotificationUsers() Handles MyBase.OnExecute
        Dim Query As String = "DELETE FROM NF_NotificationUsers WHERE(NotificationID = ?) AND (UserID = ?); "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

'''	<summary>
'''	Deletes notifications options on notifcation disable.
'''	<b>Params:</b>
'''		<i>0</i> NotificationID
''' <i>1</i> actionID of the disabled action for this notification
'''	</summary>
Public Class sp_DeleteNotificationDetailsByAction

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_DeleteNotificationDetailsByAction")
    End Sub

    ''' <summary>
    ''' Only the details for that one action are removed. The notification row and its recipients
    ''' stay.
    ''' </summary>
    Private Sub DeleteNotificationDetailsByAction() Handles MyBase.OnExecute
        Dim Query As String = "DELETE FROM NF_NotificationDetails WHERE(NotificationID = ?) AND (ActionID = ?); "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_DeleteNotificationDetails

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_DeleteNotificationDetails")
    End Sub

    ''' <summary>
    ''' Removes every detail of the notification and leaves the NF_Notifications row and its extra
    ''' recipients in place.
    ''' </summary>
    Private Sub DeleteNotificationDetails() Handles MyBase.OnExecute
        Dim Query As String = "DELETE FROM NF_NotificationDetails WHERE(NotificationID = ?); "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_AddRespondent

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_AddRespondent")
    End Sub

    ''' <summary>
    ''' Params holds the notification ID, then the user ID.
    ''' </summary>
    Private Sub AddRespondent() Handles MyBase.OnExecute
        Dim Query As String = "SET NOCOUNT ON; INSERT INTO NF_NotificationUsers (NotificationID, UserID) VALUES (?, ?); "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub
End Class

Public Class sp_AddNotificationDetails

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_AddNotificationDetails")
    End Sub

    ''' <summary>
    ''' Params must be ordered NotificationID, ActionID, Message, Subject. Message comes before
    ''' Subject, the reverse of the column order sp_GetNotificationDetails returns.
    ''' </summary>
    Private Sub AddNotificationDetails() Handles MyBase.OnExecute
        Dim Query As String = "SET NOCOUNT ON; INSERT INTO NF_NotificationDetails (NotificationID, ActionID, Message, Subject) VALUES (?, ?, ?, ?); "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub
End Class

#End Region

End Namespace
