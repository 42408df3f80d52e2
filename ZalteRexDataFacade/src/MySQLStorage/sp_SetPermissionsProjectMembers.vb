' Counts, lists and updates users and their project memberships through named SQLDataCommand
' classes. Each constructor registers a command name and attaches a handler to OnExecute. When
' executed, the handler binds values to ? placeholders, runs the SQL through Provider and passes
' the DataSet, scalar or non-query result to SetOutput. The two count classes read a check kind
' from Params(0) to choose their query.
Imports System.Text.RegularExpressions
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports Solvetix.Core.Data

Namespace MySQLStorage

	Public Class sp_SetPermissionsProjectMembers
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_SetPermissionsProjectMembers")
			AddHandler OnExecute, AddressOf UpdatePermissions
		End Sub

		Private Sub UpdatePermissions()
			' Placeholder order is security, role ID, user ID, role name. No project is named, so
			' every membership row of that user is updated, but only when the user's own role in
			' TT_Users has the given name.
			Dim cmdText As String = "UPDATE TT_ProjectMembers SET TT_ProjectMembers.Security= ?, TT_ProjectMembers.RoleID= ? FROM TT_ProjectMembers INNER JOIN TT_Roles INNER JOIN TT_Users ON TT_Users.RoleID=TT_Roles.RoleID ON TT_Users.UserID = TT_ProjectMembers.UserID WHERE TT_ProjectMembers.UserID= ? AND TT_Roles.[Name] = ?"
			SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(cmdText, Params)))
		End Sub

	End Class

	Public Class sp_RelatedObjectCountForUser
		Inherits SQLDataCommand

		Public Sub New()
			' The base is given the name sp_CanRemUser, not the class name.
			MyBase.New("sp_CanRemUser")
			AddHandler OnExecute, AddressOf GetCountByUserID
		End Sub

		Private _type As CheckTypeEnum

		''' <summary>
		''' Values are numbered from 0 by position, so Params(0) = 1 selects Bug and 4 selects
		''' BugOpenBy.
		''' </summary>
		Private Enum CheckTypeEnum
			Task
			Bug
			TimeEntry
			Project
			BugOpenBy
		End Enum

		Private Sub GetCountByUserID()
			_type = CType(Params(0), CheckTypeEnum)
			Dim cmdText As String
			' Params(1) is the user ID and fills the single placeholder of most queries.
			Dim cmdParams As Object() = {Params(1)}
			Select Case _type
				Case CheckTypeEnum.Bug
					cmdText = "SELECT COUNT(TT_Tasks.TaskID) AS cnt " & "FROM TT_Tasks INNER JOIN TT_TaskAssignee ON TT_TaskAssignee.TaskID=TT_Tasks.TaskID " & "WHERE (TT_TaskAssignee.UserID = ?) AND (TT_Tasks.TaskType = 2 ) ;"
				Case CheckTypeEnum.Project
					cmdText = "SELECT COUNT(ProjectID) AS cnt FROM TT_ProjectMembers WHERE UserID = ?"
				Case CheckTypeEnum.Task
					cmdText = "SELECT COUNT(TT_Tasks.TaskID) AS cnt " & "FROM TT_Tasks  INNER JOIN TT_TaskAssignee ON TT_TaskAssignee.TaskID=TT_Tasks.TaskID " & "WHERE (TT_TaskAssignee.UserID = ?) AND (TT_Tasks.TaskType = 1 ) ;"
				Case CheckTypeEnum.TimeEntry
					cmdText = "SELECT COUNT(EntryLogID) AS cnt FROM TT_EntryLog WHERE UserID = ?"
				Case CheckTypeEnum.BugOpenBy
					cmdText = "SELECT COUNT(TaskID) AS cnt " & "FROM vwTaskAssignee " & "WHERE (CreatedBy = ? or CompletedBy = ?) AND (TaskType = 2 ) ;"
					' This query has two placeholders, so the argument array is rebuilt with the
					' user ID twice.
					cmdParams = New Object() {Params(1), Params(1)}
			End Select
			SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, cmdParams)))
		End Sub
	End Class

	Public Class sp_RelatedObjectCountForProjectMember
		Inherits SQLDataCommand
		Public Sub New()
			MyBase.New("sp_RelatedObjectCountForProjectMember")
			AddHandler OnExecute, AddressOf GetCountByUserID
		End Sub

		Private _type As CheckTypeEnum

		''' <summary>
		''' Numbered from 0: Task is 0, Bug is 1, TimeEntry is 2 and Request is 3.
		''' </summary>
		Private Enum CheckTypeEnum
			Task
			Bug
			TimeEntry
			Request
		End Enum

		Private Sub GetCountByUserID()
			' Params(0) is the check kind, Params(1) is the user and Params(2) is the project.
			_type = CType(Params(0), CheckTypeEnum)
			Dim cmdText As String
			Select Case _type
				Case CheckTypeEnum.Task
					cmdText = "SELECT COUNT(TaskID) AS cnt FROM vwTaskAssignee " & " WHERE (AssignedToId = ? OR CreatedBy = ? OR CompletedBy = ?) AND ProjectID = ?"
					' Arguments follow the placeholders: user, user, user, project. The project
					' limit applies to the assignment and to tasks the user created or completed,
					' so only tasks in this project count.
					SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params(1), Params(1), Params(1), Params(2))))
				Case CheckTypeEnum.TimeEntry
					cmdText = "SELECT COUNT(EntryLogID) AS cnt FROM TT_EntryLog WHERE UserID = ? And ProjectID = ?"
					' Arguments follow the placeholders: user, then project.
					SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params(1), Params(2))))
			End Select
		End Sub
	End Class

	Public Class sp_GetUsersWithTimeEntriesForProjects
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetUsersWithTimeEntriesForProjects")
			AddHandler OnExecute, AddressOf GetUsersWithTimeEntriesForProjects
		End Sub

		Private Sub GetUsersWithTimeEntriesForProjects()
			' The IDs are pasted into IN (...) as text, after every character but digits, commas,
			' spaces and minus signs is stripped. No time-entry table is read: the query returns
			' distinct members of those projects whose Enabled value matches the bound
			' placeholder.
			Dim projectIds As String = Regex.Replace(Convert.ToString(Params(1)), "[^0-9, -]", "")
			Dim cmdText As String = "SELECT DISTINCT " & "TT_ProjectMembers.UserID AS UserID, TT_Users.DisplayName AS DisplayName FROM TT_ProjectMembers " & _
							"INNER JOIN TT_Users ON TT_ProjectMembers.UserID = TT_Users.UserID WHERE TT_Users.Enabled = ? " & _
							" AND TT_ProjectMembers.ProjectID IN (" & projectIds & ")"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetUserOptions
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetUserOptions")
			AddHandler OnExecute, AddressOf GetUserOps
		End Sub

		Private Sub GetUserOps()
			Dim cmdText As String = "SELECT * FROM TT_UserOps WHERE UserID=?"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetProjectUsersList
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetProjectUsersList")
			AddHandler OnExecute, AddressOf getPUL
		End Sub

		Private Sub getPUL()
			' Lists every member of one project, joined with user details, including the stored
			' Password column.
			Dim cmdText As String = "SELECT	pm.ProjectID, pm.RoleID, pm.UserID, pm.Security, pm.MemberID, TT_Users.Enabled, " & "TT_Users.UserName, TT_Users.Password, TT_Users.DisplayName, TT_Users.Email, TT_Users.HourlyRate, TT_Users.CustomerID " & _
							"FROM TT_ProjectMembers AS pm INNER Join TT_Users ON pm.UserID = TT_Users.UserID " & _
							"WHERE ProjectID = ?"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetProjectUserByID
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetProjectUserByID")
			AddHandler OnExecute, AddressOf GetProjectUserByID
		End Sub

		Private Sub GetProjectUserByID()
			' Placeholder order is user, then project.
			Dim cmdText As String = "SELECT	pm.RoleID, pm.Security, pm.UserID, TT_Users.Enabled, " & "TT_Users.UserName, TT_Users.Password, TT_Users.DisplayName, TT_Users.Email, TT_Users.HourlyRate " & _
							"FROM TT_ProjectMembers AS pm INNER Join TT_Users ON pm.UserID = TT_Users.UserID " & _
							"WHERE pm.UserID=? AND pm.ProjectID=?"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub
	End Class

	Public Class sp_GetProjectManagers
		Inherits SQLDataCommand

		Public Sub New()
			MyBase.New("sp_GetProjectManagers")
			AddHandler OnExecute, AddressOf GetManagers
		End Sub

		Private Sub GetManagers()
			' Only memberships whose project RoleID is 2 are returned.
			Dim cmdText As String = "SELECT	pm.ProjectID, pm.RoleID, pm.UserID, pm.Security, pm.MemberID, TT_Users.Enabled, " & "TT_Users.UserName, TT_Users.Password, TT_Users.DisplayName, TT_Users.Email, TT_Users.HourlyRate " & _
							"FROM TT_ProjectMembers AS pm INNER Join TT_Users ON pm.UserID = TT_Users.UserID " & _
							"WHERE pm.ProjectID = ? AND pm.RoleID=2"
			SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
		End Sub


	End Class

End Namespace
