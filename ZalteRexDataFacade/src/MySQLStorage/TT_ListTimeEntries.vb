' Reads and updates time-tracking data through named SQLDataCommand classes, one query per class.
' Each constructor passes the command's name to the base class and attaches a private handler to
' OnExecute, so the SQL is built only when the base raises that event. Each handler writes SQL
' text with ? placeholders, runs it through Provider as a DataSet, a scalar or a non-query, and
' hands the result to SetOutput. Most handlers bind the whole Params array; a few pick, repeat or
' reorder its elements so the values line up with the placeholders. sp_TGGetTasks builds its WHERE
' clause filter by filter, adding each value to the argument list as its placeholder is added.
Imports System.Text.RegularExpressions
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports Solvetix.Core.Data

Namespace MySQLStorage

	Public Class TT_ListTimeEntries
		Inherits SQLDataCommand
		
		''' <summary>
		''' Nothing runs here. The query is built and executed later, each time the base class
		''' raises OnExecute. Every class in this file follows this pattern.
		''' </summary>
		Public Sub New()
			MyBase.New("TT_ListTimeEntries")
			AddHandler OnExecute, AddressOf ListTE
		End Sub

		Private Sub ListTE()
			' The placeholders are, in order, the user, the latest date and the earliest date, and
			' both date bounds are inclusive. Within one date, the newest EntryLogID comes first.
			Dim cmdText As String = "SELECT * FROM TT_EntryLog WHERE UserID = ?  AND  EntryDate<= ?  AND EntryDate>= ? ORDER BY EntryDate, EntryLogID DESC"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_ListTimeEntriesForIDS
		Inherits SQLDataCommand
		Public Sub New()
			MyBase.New("sp_ListTimeEntriesForIDS")
			AddHandler OnExecute, AddressOf ListTimeEntriesForIDS
		End Sub

		Private Sub ListTimeEntriesForIDS()
			Dim userId As Integer = CType(Params(1), Integer)
			' The project list is pasted into the IN (...) clause as text rather than bound. Every
			' character except digits, commas, spaces and minus signs is removed first, so "1,
			' 2;x" becomes "1, 2".
			Dim projectIds As String = Regex.Replace(Convert.ToString(Params(3)), "[^0-9, -]", "")
			Dim cmdText As String = "SELECT TT_EntryLog.EntryDate, TT_Projects.Name AS ProjectName, TT_Projects.ProjectID AS ProjectID, TT_EntryLog.TaskID, TT_Categories.Name AS CategoryName, TT_EntryLog.Duration, TT_EntryLog.Description, TT_EntryLog.Billable, TT_EntryLog.EntryLogID, TT_Tasks.Title AS TaskTitle FROM TT_EntryLog" & _
					" INNER JOIN TT_Projects ON TT_EntryLog.ProjectID = TT_Projects.ProjectID INNER JOIN TT_Categories ON TT_EntryLog.CategoryID = TT_Categories.CategoryID AND TT_Projects.ProjectID = TT_Categories.ProjectID" & _
					" INNER JOIN TT_Tasks ON TT_EntryLog.TaskID = TT_Tasks.TaskID" & _
					" WHERE TT_EntryLog.ProjectID IN (" & projectIds & ") "
			' A userId of 0 turns the filter around into UserID <> ?, so entries of every user
			' whose ID differs from the bound value are returned.
			If userId <> 0 Then
				cmdText = cmdText & "AND TT_EntryLog.UserID = ? "
			Else
				cmdText = cmdText & "AND TT_EntryLog.UserID <> ? "
			End If
			cmdText = cmdText & "AND TT_EntryLog.EntryDate<= ?  AND TT_EntryLog.EntryDate>= ? ORDER BY EntryDate, EntryLogID DESC"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetTimeEntriesForUsers
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetTimeEntriesForUsers")
			AddHandler OnExecute, AddressOf GetTE
		End Sub

		Private Sub GetTE()
			Dim cmdText As String
			Dim fromDate As Date = CType(Params(1), Date)
			Dim toDate As DateTime = CType(Params(2), Date)
			Dim projId As Object = Params(3)
			' When Params(3) is non-zero, it is one project, and the three values are passed one
			' by one in placeholder order: project, from date, to date. When it is zero, the
			' ProjectID IN ? form is bound from Params as given. DISTINCT returns one row per user
			' per date.
			If Not Params(3) = 0 Then
				cmdText = "SELECT DISTINCT EntryDate AS EntryDate, UserID " & "FROM TT_EntryLog " & "WHERE ProjectID = ? AND EntryDate >= ? AND EntryDate <= ? " & "ORDER BY UserID"
				SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, projId, fromDate, toDate)))
			Else
				cmdText = "SELECT DISTINCT EntryDate AS EntryDate, UserID " & "FROM TT_EntryLog " & "WHERE ProjectID IN ? AND EntryDate >= ? AND EntryDate <= ? " & "ORDER BY UserID"
				SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
			End If
		End Sub
	End Class

	Public Class sp_GetTimeEntriesForTasks
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetTimeEntriesForTasks")
			AddHandler OnExecute, AddressOf GetTE
		End Sub

		Private Sub GetTE()
			Dim cmdText As String
			' A non-zero Params(3) filters on the task list. Zero filters on the project list
			' instead. Either way, the whole Params array is bound.
			If Not Params(3) = 0 Then
				cmdText = "SELECT DISTINCT EntryDate AS EntryDate, TaskID " & "FROM TT_EntryLog " & "WHERE TaskID IN ? AND EntryDate >= ? AND EntryDate <= ? " & "ORDER BY TaskID"
			Else
				cmdText = "SELECT DISTINCT EntryDate AS EntryDate, TaskID " & "FROM TT_EntryLog " & "WHERE ProjectID IN ? AND EntryDate >= ? AND EntryDate <= ? " & "ORDER BY TaskID"
			End If
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetSummHoursForRange
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetSummHoursForRange")
			AddHandler OnExecute, AddressOf GetSummH
		End Sub

		Private Sub GetSummH()
			' Placeholder order is latest date, earliest date, then user. SUM over no matching
			' rows yields NULL rather than 0.
			Dim cmdText As String = "SELECT SUM(Duration) AS SD FROM TT_EntryLog WHERE EntryDate <= ? AND EntryDate >= ? AND UserID=?"
			SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetSummHoursForDate
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetSummHoursForDate")
			AddHandler OnExecute, AddressOf GetSD
		End Sub

		Private Sub GetSD()
			' There is only a lower date bound, so the sum covers all of the user's entries from
			' that date onward.
			Dim cmdText As String = "SELECT SUM(Duration) AS SD FROM TT_EntryLog WHERE UserID=? AND EntryDate >= ?"
			SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_UpdatePercentCompleted
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_UpdatePercentCompleted")
			AddHandler OnExecute, AddressOf GetPercents
		End Sub

		Private Sub GetPercents()
			' The first placeholder is the new percentage and the second is the task ID.
			Dim cmdText As String = "Update TT_Tasks SET PercentCompleted= ? WHERE TaskID = ?"
			SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_TGGetTasks
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_TGGetTasks")
			AddHandler OnExecute, AddressOf GetData
		End Sub

		''' <summary>
		''' Params(1) to Params(14) hold the filters, read by position. Params(0) binds the second
		''' IN placeholder, and aTaskIds binds the first. Zero, empty strings, Nothing and
		''' Integer.MaxValue or Date.MaxValue act as "no filter", except where noted.
		''' </summary>
		Private Sub GetData()

			Dim showSubtasks As Boolean = CType(Params(1), Boolean)
			Dim aFlag As Boolean = CType(Params(2), Boolean)
			Dim aFromDate As Date = CType(Params(3), Date)
			Dim aToDate As Date = CType(Params(4), Date)
			Dim aProjID As Integer = CType(Params(5), Integer)
			Dim aTaskType As Char = CType(Params(6), Char)
			Dim aCategory As String = CType(Params(7), String)
			Dim aStatus As String = CType(Params(8), String)
			Dim aUserID As Integer = CType(Params(9), Integer)
			Dim unassignedFlag As Boolean = CType(Params(10), Boolean)
			Dim aCustomerID As Integer = CType(Params(11), Integer)
			Dim isParentSelect As Boolean = CType(Params(12), Boolean)
			Dim aTaskIds As Integer() = CType(Params(13), Integer())
			Dim aCurrentUserID As Integer = CType(Params(14), Integer) 'page user ID
			Dim cmdText As String
			' paramsList must grow in the same order that ? placeholders are appended to cmdText.
			' Each filter below adds its text and its value together to keep that order.
			Dim paramsList As Object() = {aTaskIds}
			' A parent select returns only counts, grouped further down by ProjectID when subtasks
			' are shown and by ParentID otherwise.
			If isParentSelect Then
				If showSubtasks Then
					cmdText = "SELECT COUNT(*), ts.ProjectID "
				Else
					cmdText += "SELECT COUNT(*), ts.ParentID "
				End If
			Else
				' Task IDs come out negated. parentID is the positive ProjectID when subtasks are
				' shown, and the negated ParentID otherwise. For example, task 7 under task 3
				' gives ID -7 and parentID -3.
				cmdText = "select distinct -ts.TaskID ID, ts.Title, ts.CategoryName Category, ts.ProjectID projID, ts.TaskType, " & _
						"ts.PercentCompleted,ts.StatusName Status, ts.MessageCount MsgCount, ts.AttachCount, ts.Status StatusNumber," & _
						" ts.EstCompletionDate DueDate, ts.CreationDate, ts.ParentID tsParID,"
				If showSubtasks Then cmdText += "ts.ProjectID parentID " Else cmdText &= "-ts.ParentID parentID "
			End If
			cmdText += "from vwTaskAssignee ts "
			cmdText += "INNER JOIN TT_Categories AS cat ON cat.CategoryID = ts.CategoryID "
			cmdText += "WHERE ts.TaskID IN ? "
			' Both branches add a second IN placeholder except the parent-select branch without
			' subtasks. With aFlag False, only top-level tasks (ParentID = 0) are kept.
			If isParentSelect Then
				cmdText += "AND ts.ProjectID IN ? "
				If showSubtasks Then
					If Not aFlag Then cmdText += "AND ts.ParentID = 0 "
				Else
					cmdText += "AND ts.ParentID <> 0 "
				End If
			Else
				If showSubtasks Then
					cmdText += "AND ts.ProjectID IN ? "
					If Not aFlag Then cmdText += "AND ts.ParentID = 0 "
				Else
					cmdText += "AND ts.ParentID IN ? "
				End If
			End If

			' This value fills the second IN placeholder added above.
			ReDim Preserve paramsList(UBound(paramsList) + 1)
			paramsList(UBound(paramsList)) = Params(0)

			' A Nothing date (Date.MinValue) and Date.MaxValue both mean no bound on
			' EstCompletionDate.
			If Not aFromDate = Nothing And Not aFromDate = Date.MaxValue Then
				cmdText += " AND ts.EstCompletionDate >= ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aFromDate
			End If

			If Not aToDate = Nothing And Not aToDate = Date.MaxValue Then
				cmdText += " AND ts.EstCompletionDate <= ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aToDate
			End If

			If Not aProjID = 0 Then
				cmdText += " AND ts.ProjectID = ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aProjID
			End If

			' T selects TaskType 1, R selects 3 and B selects 2. Any other character adds no type
			' filter and needs no argument.
			Select Case aTaskType
				Case "T"c
					cmdText += " AND TaskType = 1 "
				Case "R"c
					cmdText += " AND TaskType = 3 "
				Case "B"c
					cmdText += " AND TaskType = 2 "
			End Select

			If Not aCategory = "" Then
				cmdText += " AND cat.Abbreviation LIKE ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aCategory
			End If

			' An empty status adds no filter. "Unfinished" excludes tasks treated as completed,
			' and needs no argument. Any other value is matched with LIKE.
			If Not aStatus = "" And Not aStatus = "Unfinished" Then
				cmdText += " AND ts.StatusName LIKE ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aStatus
			ElseIf Not aStatus = "" And aStatus = "Unfinished" Then
				cmdText += " AND ts.TreatAsCompleted <> 1"
			End If

			' aUserID 0 means any assignee. Integer.MaxValue skips this filter and instead asks
			' for unassigned tasks further down.
			If Not aUserID = 0 And Not aUserID = Integer.MaxValue Then
				cmdText += " AND ts.AssignedToId = ? "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aUserID
			End If

			' This clause has two placeholders, so the same user ID is appended twice.
			If Not aCurrentUserID = 0 And Not aCurrentUserID = Integer.MaxValue Then
				cmdText += " AND ((ts.AssignedToId = ?) or (ts.CreatedBy = ?)) "
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aCurrentUserID
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aCurrentUserID
			End If

			If aUserID = Integer.MaxValue Then cmdText += " AND ts.AssignedToId IS NULL "

			If Not unassignedFlag Then cmdText += " AND ts.TreatAsCompleted <> 1"
			' Integer.MaxValue keeps projects that have no customer. A positive ID keeps that
			' customer's projects. Zero or a negative value adds no filter.
			If aCustomerID = Integer.MaxValue Then
				cmdText += " AND EXISTS (SELECT * FROM TT_Projects AS pj WHERE pj.ProjectID = ts.ProjectID AND pj.CustomerID IS NULL)"
			ElseIf aCustomerID > 0 Then
				cmdText += " AND EXISTS (SELECT * FROM TT_Projects AS pj WHERE pj.ProjectID = ts.ProjectID AND pj.CustomerID = ?)"
				ReDim Preserve paramsList(UBound(paramsList) + 1)
				paramsList(UBound(paramsList)) = aCustomerID
			End If

			If isParentSelect Then
				If showSubtasks Then cmdText += " GROUP BY ts.ProjectID " Else cmdText += " GROUP BY ts.ParentID "
			End If

			' A second statement adds a second result table, listing assignees for all tasks in
			' the view, not just the filtered ones.
			If Not isParentSelect Then
				cmdText += "; SELECT TaskID, AssignedToId, AssignedToName FROM vwTaskAssignee"
			End If
			Dim rp As IResourceProvider = ZalteRex.Common.Configuration.ResourceProvider
			Dim db As System.Data.DataSet = Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, paramsList))
			If Not isParentSelect Then
				' The computed Type column picks a localized label. TaskType 2 gives bug_name and
				' 3 gives request_name. Otherwise, a non-zero tsParID gives subtask_name and a
				' zero one gives task_name. tsParID exists only in the non-parent select.
				db.Tables(0).Columns.Add("Type", GetType(String), _
					"IIF(TaskType = 2, '" & rp.GetResourceString("bug_name") & "', " & _
					"IIF(TaskType = 3, '" & rp.GetResourceString("request_name") & "', " & _
					"IIF(tsParID <> 0,'" & rp.GetResourceString("subtask_name") & "' , '" & rp.GetResourceString("task_name") & "')))")
			End If
			SetOutput(db)
		End Sub
	End Class

	Public Class sp_GetTVTaskList
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetTVTaskList")
			AddHandler OnExecute, AddressOf GetList
		End Sub

		Private Sub GetList()
			Dim cmdText As String = _
				"SELECT RelatedID = 0, T.TaskID, T.Title, T.EstCompletionDate, cat.Name AS CategoryName, " & _
				"us.DisplayName AS AssignedToName, TaskType = 'Task', stat.StatusName AS Status, T.PercentCompleted " & _
				"FROM tt_tasks AS T " & _
				"INNER JOIN TT_Users AS us ON us.UserID=T.AssignedTo " & _
				"INNER JOIN TT_Categories AS cat ON cat.CategoryID=T.CategoryID " & _
				"INNER JOIN DD_Statuses AS stat ON stat.Number=T.Status AND stat.StatusType='Task' AND stat.ProjectID=T.ProjectID "
			' With an empty Params, no WHERE is added and every task that has a matching user,
			' category and status row is listed.
			If Params.Length > 0 Then cmdText += "WHERE T.ProjectID=? AND T.ParentID=?"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetTimeOnTask
		Inherits SQLDataCommand
		Public Sub New()
			MyBase.New("sp_GetTimeOnTask")
			AddHandler OnExecute, AddressOf GetTimeOnTask
		End Sub

		Private Sub GetTimeOnTask()
			' GROUP BY TaskID means a task with no entries yields no row at all, rather than a row
			' holding NULL.
			Dim cmdText As String = "SELECT SUM(Duration) AS TotalDuration FROM TT_EntryLog WHERE TaskID= ? GROUP BY TaskID"
			SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class
End Namespace
