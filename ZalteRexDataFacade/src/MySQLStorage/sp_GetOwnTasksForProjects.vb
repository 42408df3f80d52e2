' Lists TaskType 1 tasks in a set of projects that a user is tied to, either as an assignee or
' through a TT_Workflow row with Action 1 and ObjectType 3, and merges both sets with UNION ALL.
' Params(0) is the user ID, Params(1) the project ID list, Params(2) one project ID or 0 for all,
' and Params(3) whether completed tasks stay in. Each branch binds its values twice, once for each
' SELECT. The merged first table is passed to SQLDataCommandHelper.RemoveRepeatedRecords before
' the dataset is returned.
Imports System
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
Public Class sp_GetOwnTasksForProjects : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetOwnTasksForProjects")
	End Sub

	Private Sub GetOwnTasksForUser() Handles MyBase.OnExecute
		Dim query As String
		Dim ds as DataSet
		Dim tbl as DataTable
		
		If(Params(2) = 0) then
			' The vbTab after StatusName supplies the whitespace before FROM; without it the alias
			' and the keyword would run together.
			query = "SELECT TT_Tasks.*, 0 AS TaskNum, TT_Projects.Name as ProjectTitle,DD_Statuses.StatusName as StatusName" + vbTab +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER JOIN TT_TaskAssignee ON TT_TaskAssignee.TaskID = TT_Tasks.TaskID INNER Join DD_Statuses ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task' ) " +
			"WHERE TT_Tasks.TaskType = 1 AND TT_TaskAssignee.UserID = ? AND TT_Tasks.ProjectID IN ? " +
			" UNION  ALL SELECT TT_Tasks.*, 0 AS TaskNum, TT_Projects.Name as ProjectTitle,DD_Statuses.StatusName as StatusName" + vbTab +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER Join TT_Workflow ON TT_Workflow.ObjectID=TT_Tasks.TaskID INNER Join DD_Statuses ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task') " +
			"WHERE TT_Tasks.TaskType = 1 AND TT_Workflow.UserID = ? AND TT_Workflow.Action = 1 AND TT_Workflow.ObjectType = 3 " +
			" AND TT_Tasks.ProjectID IN ? "
			' The condition is added to the first SELECT's WHERE, before the UNION, and to the
			' end of the whole text, after the second SELECT's WHERE.
			If(Params(3) <> True) then
				' This relies on " UNION " appearing exactly once in the text, since any other
				' occurrence would receive the filter as well.
				query = query.Replace(" UNION ", " AND DD_Statuses.TreatAsCompleted <> 1 UNION ") + " AND DD_Statuses.TreatAsCompleted <> 1"
			End If
			' The values follow the order of the markers: the user and the project list for the
			' first SELECT, then the user and the project list again for the second.
			ds = Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params(0), Params(1), Params(0), Params(1)))
		Else
			query = "SELECT TT_Tasks.*, 0 AS TaskNum, TT_Projects.Name as ProjectTitle,DD_Statuses.StatusName as StatusName" + vbTab +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER JOIN TT_TaskAssignee ON TT_TaskAssignee.TaskID = TT_Tasks.TaskID INNER Join DD_Statuses ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task') " +
			"WHERE TT_Tasks.TaskType = 1 AND TT_TaskAssignee.UserID = ? AND TT_Tasks.ProjectID IN ? AND TT_Tasks.ProjectID = ? " +
			" UNION ALL SELECT TT_Tasks.*, 0 AS TaskNum, TT_Projects.Name as ProjectTitle,DD_Statuses.StatusName as StatusName" + vbTab +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER Join TT_Workflow ON TT_Workflow.ObjectID=TT_Tasks.TaskID INNER Join DD_Statuses ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task') " +
			"WHERE TT_Tasks.TaskType = 1 AND TT_Workflow.UserID = ? AND TT_Workflow.Action = 1 AND TT_Workflow.ObjectType = 3 " +
			" AND TT_Tasks.ProjectID IN ? AND TT_Tasks.ProjectID = ? "
			If(Params(3) <> True) then
				query = query.Replace(" UNION ", " AND DD_Statuses.TreatAsCompleted <> 1 UNION ") + " AND DD_Statuses.TreatAsCompleted <> 1"
			End If
			ds = Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params(0), Params(1), Params(2),Params(0), Params(1), Params(2)))
		End If
		' UNION ALL keeps a task that is both assigned and in the workflow twice, so repeated rows
		' are handled on the first table before output.
		tbl = ds.Tables(0)
		SQLDataCommandHelper.RemoveRepeatedRecords(tbl)
		Me.SetOutput(ds)
	End Sub
End Class
End Namespace
