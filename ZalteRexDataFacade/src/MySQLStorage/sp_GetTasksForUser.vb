' Lists the tasks in one project that are assigned to one user through TT_TaskAssignee, adding a
' constant TaskNum of 0, ProjectTitle and StatusName; Params is the user ID then the project ID.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetTasksForUser : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetTasksForUser")
	End Sub

	Private Sub GetTasksForUser() Handles MyBase.OnExecute
		Dim query As String
		
		' Unlike sp_GetOwnTasksForProjects, this ignores workflow links and TaskType, and the
		' vbTab separates StatusName from FROM.
		query = "SELECT TT_Tasks.*, 0 AS TaskNum, TT_Projects.Name as ProjectTitle,DD_Statuses.StatusName as StatusName" + vbTab +
		"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER JOIN TT_TaskAssignee ON TT_TaskAssignee.TaskID = TT_Tasks.TaskID INNER Join DD_Statuses ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task') " +
		"WHERE TT_TaskAssignee.UserID = ? AND TT_Tasks.ProjectID= ? "
		
		Me.SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)))
	End Sub
End Class
End Namespace
