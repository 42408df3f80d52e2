' Lists TaskType 1 tasks in a set of projects, with their project and status names. The list can
' be narrowed to one project and can hide completed tasks. Params(0) is the project ID list,
' Params(1) is a single project ID or 0 for all of them, and Params(2) says whether completed
' tasks stay in. When Params(2) is not True, tasks whose status has TreatAsCompleted = 1 are
' dropped.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetAllTasksForProjects : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetAllTasksForProjects")
	End Sub

	Private Sub GetAT() Handles MyBase.OnExecute
		Dim query As String
		
		' For example, Params {ids, 0, False} takes this branch, appends the TreatAsCompleted
		' filter and binds only the ID list to the one marker.
		If(Params(1) = 0) then
			query = "SELECT	TT_Tasks.*, TT_Projects.Name as ProjectTitle, DD_Statuses.StatusName as StatusName " +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER Join DD_Statuses	ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task')" +
			"WHERE TT_Tasks.TaskType = 1 AND TT_Tasks.ProjectID IN ? "
			If(Params(2) <> True) then
				query = query + " AND DD_Statuses.TreatAsCompleted <> 1"
			End If
			Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params(0))))
		Else
			query = "SELECT	TT_Tasks.*, TT_Projects.Name as ProjectTitle, DD_Statuses.StatusName as StatusName " +
			"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER Join DD_Statuses	ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task')" +
			"WHERE TT_Tasks.TaskType = 1 AND TT_Tasks.ProjectID IN ? AND TT_Tasks.ProjectID = ?"
			If(Params(2) <> True) then
				query = query + " AND DD_Statuses.TreatAsCompleted <> 1"
			End If
			Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params(0), Params(1))))
		End If
	End Sub
End Class
End Namespace
