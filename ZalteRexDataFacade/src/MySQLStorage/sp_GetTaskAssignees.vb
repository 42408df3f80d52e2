' Returns the full TT_Users row of each user assigned to one task, found through TT_TaskAssignee;
' a task with no assignees gives an empty table.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetTaskAssignees : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetTaskAssignees")
	End Sub

	Private Sub GetAssignees() Handles MyBase.OnExecute
		Dim query As String
		query = "SELECT TT_Users.* FROM TT_TaskAssignee INNER JOIN TT_Users ON TT_Users.UserID = TT_TaskAssignee.UserID " +
		" WHERE TT_TaskAssignee.TaskID = ?"
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
