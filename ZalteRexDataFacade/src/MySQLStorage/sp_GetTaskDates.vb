' Three commands return tasks whose schedule overlaps a date window. Each takes Params(1) as the
' window end and Params(2) as the window start. Each also takes Params(3) as a project ID, where 0
' removes the single-project condition. The classes differ in what Params(0) lists and what they
' join: task or project IDs with assignee names, user IDs with project names, or task or project
' IDs alone.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetTaskDatesWithAssignees : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_GetTaskDatesWithAssignees")
	End Sub

	Private Sub GetTD() Handles MyBase.OnExecute
		Dim query As String
		
		' When Params(3) is nonzero, Params(0) is a list of task IDs inside that project;
		' otherwise it is a list of project IDs. The LEFT JOINs keep unassigned tasks with a null
		' DisplayName, and a task with several assignees gives one row for each.
		If(Params(3) <> 0) then
			' As an example of the overlap test, a task running from day 5 to estimated day 12 is
			' kept for a window from day 10 to day 20, since 5 <= 20 and 12 >= 10. A null
			' completion date keeps any task that starts by the window end.
			query = "SELECT t.Title AS TaskTitle, t.StartDate AS startDate, t.EstCompletionDate AS EstCompletionDate, us.DisplayName as DisplayName " + _
			"FROM TT_Tasks as t " + _
			"LEFT JOIN TT_TaskAssignee AS tas ON tas.TaskID = t.TaskID " + _
			"LEFT JOIN TT_Users AS us ON us.UserID = tas.UserID " + _
			"WHERE t.TaskID IN ?" + _
			" AND (t.StartDate < = ?) AND (t.EstCompletionDate IS NULL OR (t.EstCompletionDate >= t.StartDate AND t.EstCompletionDate >= ?))" + _
			" AND t.ProjectID = ? ORDER BY t.Title"
		Else
			query = "SELECT t.Title AS TaskTitle, t.StartDate AS startDate, t.EstCompletionDate AS EstCompletionDate, us.DisplayName as DisplayName " + _
			"FROM TT_Tasks AS t LEFT JOIN TT_TaskAssignee AS tas ON tas.TaskID = t.TaskID " + _
			"LEFT JOIN TT_Users AS us ON us.UserID = tas.UserID " + _
			"WHERE t.ProjectID IN ?" + _
			" AND (t.StartDate < = ?) AND (t.EstCompletionDate IS NULL OR (t.EstCompletionDate >= t.StartDate AND t.EstCompletionDate >= ?))" + _
			" ORDER BY t.Title"
		End If
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class

Public Class sp_GetTaskDatesPerUser : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_GetTaskDatesPerUser")
	End Sub

	Private Sub GetTD() Handles MyBase.OnExecute
		Dim query As String
		
		' Here Params(0) is a list of user IDs, and the inner joins return only tasks that have an
		' assignee, one row per assignee, sorted by display name.
		If(Params(3) <> 0) then
			query = "select us.DisplayName, us.UserID, ts.TaskID, ts.Title as TaskTitle, ts.StartDate, ts.EstCompletionDate AS EstCompletionDate, pj.Name as ProjectName " +
					"from TT_TaskAssignee tta inner join TT_Users us ON us.UserID=tta.UserID " +
					"inner join TT_Tasks ts ON ts.TaskID=tta.TaskID " +
					"inner join TT_Projects as pj on pj.ProjectID = ts.ProjectID " +
					"where (us.UserID in ?) AND (ts.StartDate <= ?) AND (ts.EstCompletionDate IS NULL OR (ts.EstCompletionDate >= ts.StartDate AND ts.EstCompletionDate >= ?)) AND ts.ProjectID = ? " +
					"ORDER BY us.DisplayName"
		Else
			query = "select us.DisplayName, us.UserID, ts.TaskID, ts.Title as TaskTitle, ts.StartDate, ts.EstCompletionDate AS EstCompletionDate, pj.Name as ProjectName " +
					"from TT_TaskAssignee tta inner join TT_Users us ON us.UserID=tta.UserID " +
					"inner join TT_Tasks ts ON ts.TaskID=tta.TaskID " +
					"inner join TT_Projects as pj on pj.ProjectID = ts.ProjectID " +
					"where (us.UserID in ?) AND (ts.StartDate <= ?) AND (ts.EstCompletionDate IS NULL OR (ts.EstCompletionDate >= ts.StartDate AND ts.EstCompletionDate >= ?)) " +
					"ORDER BY us.DisplayName"
		End If
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class

Public Class sp_GetTaskDates : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_GetTaskDates")
	End Sub

	Private Sub GetTD() Handles MyBase.OnExecute
		Dim query As String
		
		' This applies the same overlap test to TT_Tasks alone, so each task appears once.
		If(Params(3) <> 0) then
			query = "SELECT Title AS TaskTitle, StartDate AS startDate, EstCompletionDate AS EstCompletionDate FROM TT_Tasks " + _
			"WHERE TaskID IN ?" + _
			" AND (StartDate < = ?) AND (EstCompletionDate IS NULL OR (EstCompletionDate >= StartDate AND EstCompletionDate >= ?))" + _
			" AND ProjectID = ? ORDER BY Title"
		Else
			query = "SELECT Title AS TaskTitle, StartDate AS startDate, EstCompletionDate AS EstCompletionDate FROM TT_Tasks " + _
			"WHERE ProjectID IN ?" + _
			" AND (StartDate < = ?) AND (EstCompletionDate IS NULL OR (EstCompletionDate >= StartDate AND EstCompletionDate >= ?))" + _
			" ORDER BY Title"
		End If
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
