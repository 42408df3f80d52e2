' Runs a text search across projects, tasks, bugs, requests and time entries and returns one
' combined DataTable. Find turns the search text into a LIKE pattern once, then calls
' performSearch for each target whose bit is set in targetList. Every per-target query selects the
' same six columns, so mergeResults can stack the tables before renumberResults numbers the rows.
' Each query keeps only IDs that PermissionService authorizes for the user, and SearchFilters can
' add a creation-date range and, for tasks, an assignee.
Imports System.Web
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Data

Public Class SearchService

	''' <summary>
	''' 31 is 1+2+4+8+16, so by default every bit Find tests is set; DateFilter (32) is not
	''' included.
	''' </summary>
	Public Const DEFAULTTARGETS As Integer = 31

	Private Shared provider As IDataProvider = Solvetix.Core.Configuration.Provider

	Public Sub New()
	End Sub

	Private Shared ReadOnly Property Prefix() As String
		Get
			Select Case Solvetix.Core.Configuration.StorageMode
				Case Solvetix.Core.Configuration.StorageModeEnum.SQLServer
					Return "%"
				Case Solvetix.Core.Configuration.StorageModeEnum.Access
					Return "%"
				Case Else
					Return "%"
			End Select
		End Get
	End Property

	''' <summary>
	''' Escapes LIKE special characters by wrapping each one in brackets, then joins the
	''' space-separated words with % and puts % at both ends, so the words must appear in that
	''' order. "[" is replaced first so that brackets added by later replacements are not escaped
	''' again. Example: "fix 50%" becomes "%fix%50[%]%".
	''' </summary>
	Private Shared Function GetPrefixedValue(ByVal value As String) As String
		Dim result As String
		Dim escaped As String = value.Replace("[", "[[]").Replace("\", "[\]").Replace("%", "[%]").Replace("_", "[_]").Replace("^", "[^]").Replace("?", "[?]").Replace("!", "[!]")
		result = "%"
		Dim words As String()
		words = escaped.Split(" "c)
		For Each word As String In words
			result = result & word & "%"
		Next
		Return result
	End Function

	''' <summary>
	''' destTable is ByRef. The first table becomes the result as it is, and each later table is
	''' combined with it through ConcatTables, whose result replaces destTable.
	''' </summary>
	Private Shared Sub mergeResults(ByVal srcTable As DataTable, ByRef destTable As DataTable)
		If destTable Is Nothing Then
			destTable = srcTable
		Else
			destTable = SQLDataCommandHelper.ConcatTables(srcTable, destTable)
		End If
	End Sub

	''' <summary>
	''' Every query selects 0 as ResNumber; this overwrites it with 1, 2, 3 and so on, in the row
	''' order of the combined table.
	''' </summary>
	Private Shared Function renumberResults(ByVal tbl As DataTable) As DataTable
		Dim number As Integer
		For Each row As DataRow In tbl.Rows
			number += 1
			row("ResNumber") = number
		Next
		Return tbl
	End Function

	''' <summary>
	''' HTML-encodes the pattern for the second LIKE against Description, so text kept in encoded
	''' form also matches; "%a&amp;b%" becomes "%a&amp;amp;b%". Brackets and % are left unchanged by
	''' encoding.
	''' </summary>
	Private Shared Function makeSearchStringForRichDescription(ByVal str As String) As String
		Return HttpUtility.HtmlEncode(str)
	End Function

	''' <summary>
	''' Fills the positional ? placeholders in the order they appear. For projects, tasks, bugs and
	''' requests: slot 0 holds the plain pattern, 1 the encoded pattern, 2 the workflow ObjectType,
	''' 3 the authorized ID list, and 4 and 5 the optional dates.
	''' </summary>
	Private Shared Function performSearch(ByVal loggedUser As User, ByVal target As SearchTarget, ByVal stringForSearch As String, ByVal filterBy As SearchFilters) As DataTable
		Dim command As IDbCommand
		Dim sql As String = Nothing
		Dim parameters As Object() = Nothing
		Dim whereClause As String = ""

		Select Case target
			Case SearchTarget.Projects
				sql = "SELECT 'Project' as ResType, 0 as ResNumber , ProjectID as ID, TT_Projects.Name As Title, TT_Projects.Description, TT_Workflow.EntryDate AS DateCreate FROM TT_Projects  INNER JOIN TT_Workflow ON TT_Workflow.ObjectID = TT_Projects.ProjectID "
				whereClause = " ( (TT_Projects.Name LIKE ? OR TT_Projects.Description LIKE ? ) AND TT_Workflow.ObjectType = ? AND TT_Workflow.Action = 1 AND TT_Projects.ProjectID IN ? ) "
				parameters = New Object(5) {}
				parameters(0) = stringForSearch
				parameters(1) = makeSearchStringForRichDescription(stringForSearch)
				parameters(2) = 1
				parameters(3) = PermissionService.GetAuthorizedProjectList(loggedUser)
				If filterBy IsNot Nothing Then
					' The range applies only when ByCreationDate is set and neither From nor To
					' falls in the year of DateTime.MinValue or MaxValue, so an unset date leaves
					' it off. From moves to 00:00:00 and To to 23:59:59, which makes both end days
					' inclusive; a To of 08:30 becomes 23:59:59 of that day.
					If filterBy.ByCreationDate And filterBy.From.Year <> DateTime.MinValue.Year And filterBy.From.Date.Year <> DateTime.MaxValue.Year And filterBy.To.Date.Year <> DateTime.MinValue.Year And filterBy.To.Date.Year <> DateTime.MaxValue.Year Then
						whereClause &= " AND TT_Workflow.EntryDate >= ? AND TT_Workflow.EntryDate <= ? "
						ReDim Preserve parameters(6)
						parameters(4) = New DateTime(filterBy.From.Year, filterBy.From.Month, filterBy.From.Day, 0, 0, 0)
						parameters(5) = New DateTime(filterBy.To.Year, filterBy.To.Month, filterBy.To.Day, 23, 59, 59)
					End If
				End If

			Case SearchTarget.Tasks
				sql = "SELECT 'Task' as ResType, 0 as ResNumber, TT_Tasks.TaskID as ID, TT_Tasks.Title, TT_Tasks.Description, TT_Workflow.EntryDate AS DateCreate  FROM TT_Tasks  INNER JOIN TT_Workflow ON TT_Workflow.ObjectID = TT_Tasks.TaskID "
				' TaskType 1 separates tasks from the bugs (2) and requests (3) held in the same
				' TT_Tasks table.
				whereClause = " ( (TT_Tasks.Title LIKE ? OR TT_Tasks.Description LIKE ? ) AND TT_Workflow.ObjectType = ? AND TT_Workflow.Action = 1 AND TT_Tasks.TaskID IN ? AND TT_Tasks.TaskType = 1 ) "
				parameters = New Object(5) {}
				parameters(0) = stringForSearch
				parameters(1) = makeSearchStringForRichDescription(stringForSearch)
				parameters(2) = 3
				parameters(3) = PermissionService.GetAuthorizedTaskList(loggedUser, 0)
				If filterBy IsNot Nothing Then
					If filterBy.ByAssignee Then
						' The join can be appended here because WHERE is added only at the end of
						' the method. Only the Tasks target applies the assignee filter.
						sql &= " INNER JOIN TT_TaskAssignee ON TT_Tasks.TaskID = TT_TaskAssignee.TaskID "
						whereClause = whereClause & " AND TT_TaskAssignee.UserID = " & filterBy.Assignee.ToString() & " "
					End If
					If filterBy.ByCreationDate And filterBy.From.Year <> DateTime.MinValue.Year And filterBy.From.Date.Year <> DateTime.MaxValue.Year And filterBy.To.Date.Year <> DateTime.MinValue.Year And filterBy.To.Date.Year <> DateTime.MaxValue.Year Then
						whereClause &= " AND TT_Workflow.EntryDate >= ? AND TT_Workflow.EntryDate <= ? "
						ReDim Preserve parameters(6)
						parameters(4) = New DateTime(filterBy.From.Year, filterBy.From.Month, filterBy.From.Day, 0, 0, 0)
						parameters(5) = New DateTime(filterBy.To.Year, filterBy.To.Month, filterBy.To.Day, 23, 59, 59)
					End If
				End If

			Case SearchTarget.Bugs
				parameters = New Object(5) {}
				parameters(0) = stringForSearch
				parameters(1) = makeSearchStringForRichDescription(stringForSearch)
				parameters(2) = 3
				parameters(3) = PermissionService.GetAuthorizedBugList(loggedUser, 0)
				sql = "SELECT 'Bug' as ResType, 0 as ResNumber , TaskID as ID, TT_Tasks.Title, TT_Tasks.Description, TT_Workflow.EntryDate AS DateCreate FROM TT_Tasks  INNER JOIN TT_Workflow ON TT_Workflow.ObjectID = TT_Tasks.TaskID "
				whereClause = " ( (Title LIKE ? OR TT_Tasks.Description LIKE ?) AND TT_Workflow.ObjectType = ? AND TT_Workflow.Action = 1 AND TT_Tasks.TaskID IN ? AND TT_Tasks.TaskType = 2 ) "
				If filterBy IsNot Nothing Then
					If filterBy.ByAssignee Then
					End If
					If filterBy.ByCreationDate And filterBy.From.Year <> DateTime.MinValue.Year And filterBy.From.Date.Year <> DateTime.MaxValue.Year And filterBy.To.Date.Year <> DateTime.MinValue.Year And filterBy.To.Date.Year <> DateTime.MaxValue.Year Then
						whereClause &= " AND TT_Workflow.EntryDate >= ? AND TT_Workflow.EntryDate <= ? "
						ReDim Preserve parameters(6)
						parameters(4) = New DateTime(filterBy.From.Year, filterBy.From.Month, filterBy.From.Day, 0, 0, 0)
						parameters(5) = New DateTime(filterBy.To.Year, filterBy.To.Month, filterBy.To.Day, 23, 59, 59)
					End If
				End If

			Case SearchTarget.Requests
				parameters = New Object(5) {}
				parameters(0) = stringForSearch
				parameters(1) = makeSearchStringForRichDescription(stringForSearch)
				parameters(2) = 3
				parameters(3) = PermissionService.GetAuthorizedRequestList(loggedUser, 0)
				sql = "SELECT 'Request' as ResType, 0 as ResNumber , TaskID as ID, TT_Tasks.Title, TT_Tasks.Description, TT_Workflow.EntryDate AS DateCreate FROM TT_Tasks  INNER JOIN TT_Workflow ON TT_Workflow.ObjectID = TT_Tasks.TaskID "
				whereClause = " ( (TT_Tasks.Title LIKE ? OR TT_Tasks.Description LIKE ?) AND TT_Workflow.ObjectType = ? AND TT_Workflow.Action = 1 AND TT_Tasks.TaskID IN ? AND TT_Tasks.TaskType = 3 ) "
				If filterBy IsNot Nothing Then
					If filterBy.ByAssignee Then
					End If
					If filterBy.ByCreationDate And filterBy.From.Year <> DateTime.MinValue.Year And filterBy.From.Date.Year <> DateTime.MaxValue.Year And filterBy.To.Date.Year <> DateTime.MinValue.Year And filterBy.To.Date.Year <> DateTime.MaxValue.Year Then
						whereClause &= " AND TT_Workflow.EntryDate >= ? AND TT_Workflow.EntryDate <= ? "
						ReDim Preserve parameters(6)
						parameters(4) = New DateTime(filterBy.From.Year, filterBy.From.Month, filterBy.From.Day, 0, 0, 0)
						parameters(5) = New DateTime(filterBy.To.Year, filterBy.To.Month, filterBy.To.Day, 23, 59, 59)
					End If
				End If

			' Time entries search only Description with the plain pattern, so the slots shift: 0
			' is the pattern, 1 the authorized task list, and 2 and 3 the dates.
			Case SearchTarget.TimeEntries
				parameters = New Object(3) {}
				sql = "SELECT 'Time entry' as ResType, 0 as ResNumber , EntryLogID as ID, 'N/A' as Title, Description, EntryDate AS DateCreate FROM TT_EntryLog "
				whereClause = " (Description LIKE ? AND TaskID IN ?) "
				parameters(0) = stringForSearch
				parameters(1) = PermissionService.GetAuthorizedTaskList(loggedUser, 0)
				If filterBy IsNot Nothing Then
					If filterBy.ByCreationDate And filterBy.From.Year <> DateTime.MinValue.Year And filterBy.From.Date.Year <> DateTime.MaxValue.Year And filterBy.To.Date.Year <> DateTime.MinValue.Year And filterBy.To.Date.Year <> DateTime.MaxValue.Year Then
						whereClause &= " AND EntryDate >= ? AND EntryDate <= ? "
						ReDim Preserve parameters(4)
						parameters(2) = New DateTime(filterBy.From.Year, filterBy.From.Month, filterBy.From.Day, 0, 0, 0)
						parameters(3) = New DateTime(filterBy.To.Year, filterBy.To.Month, filterBy.To.Day, 23, 59, 59)
					End If
				End If
		End Select

		sql = sql & " WHERE " & whereClause
		command = provider.GetGenericCommand(sql, parameters)
		' Only the first table of the returned dataset is used.
		Return provider.ExecuteDataset(command).Tables(0)
	End Function

	''' <summary>
	''' Each bit of targetList selects one SearchTarget; targetList 6 (2+4) searches tasks and bugs
	''' only. Projects start the result and the other targets are merged onto it. Returns Nothing
	''' when no bit from 1 to 16 is set, for example 0 or 32.
	''' </summary>
	Public Shared Function Find(ByVal loggedUser As User, ByVal searchText As String, Optional ByVal targetList As Integer = DEFAULTTARGETS, Optional ByVal filterBy As SearchFilters = Nothing) As DataTable
		searchText = GetPrefixedValue(searchText)
		Dim results As DataTable = Nothing
		If (targetList And 1) <> 0 Then results = performSearch(loggedUser, SearchTarget.Projects, searchText, filterBy)
		If (targetList And 2) <> 0 Then mergeResults(performSearch(loggedUser, SearchTarget.Tasks, searchText, filterBy), results)
		If (targetList And 4) <> 0 Then mergeResults(performSearch(loggedUser, SearchTarget.Bugs, searchText, filterBy), results)
		If (targetList And 8) <> 0 Then mergeResults(performSearch(loggedUser, SearchTarget.Requests, searchText, filterBy), results)
		If (targetList And 16) <> 0 Then mergeResults(performSearch(loggedUser, SearchTarget.TimeEntries, searchText, filterBy), results)
		If results Is Nothing Then
			Return Nothing
		Else
			Return renumberResults(results)
		End If
	End Function

	''' <summary>
	''' From and To are read only when ByCreationDate is set, and Assignee only when ByAssignee is
	''' set and the target is Tasks.
	''' </summary>
	Public Class SearchFilters
		Public ByCreationDate As Boolean
		Public ByAssignee As Boolean
		Public From As DateTime
		Public [To] As DateTime
		Public Assignee As Integer

		Public Sub New()
		End Sub
	End Class

	''' <summary>
	''' Powers of two, matching the bits Find tests in targetList.
	''' </summary>
	Public Enum SearchTarget As Integer
		Projects = 1
		Tasks = 2
		Bugs = 4
		Requests = 8
		TimeEntries = 16
		DateFilter = 32
	End Enum

End Class
