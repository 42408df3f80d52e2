Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace Operations

	''' <summary>
	''' DAC for users
	''' </summary>
	Public Class DACUsers
        Inherits MapperBase

#Region " Runtime Proxy "

		''' <summary>
		''' One proxy instance is shared by every instance of this class.
		''' </summary>
		Private Shared storage As StorageProxy = StorageProxy.Storage

#End Region

#Region " Metadata "

		''' <inheritdoc/>
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.UserCollection"
            End Get
        End Property

		''' <inheritdoc/>
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.User"
            End Get
        End Property

		''' <inheritdoc/>
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "UserID"
            End Get
        End Property

		''' <inheritdoc/>
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Users"
            End Get
        End Property

		''' <inheritdoc/>
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(ZalteRex.BusinessLogic.Entities.User)
            End Get
        End Property

#End Region

#Region " OC Customizations "

		''' <summary>
		''' Retrieves <see cref="User"/> instance by user name
		''' </summary>
		''' <param name="userName"> </param>
		''' <returns> instance of <see cref="User"/>, or nothing, if the user is not found </returns>
		Public Function GetUserByUserName(ByVal userName As String) As User

			' An unknown user name yields Nothing rather than an exception, unlike
			' GetProjectUserByID.
			Dim ds As DataSet = storage.ExecuteCommand("TT_GetUserByUserName", userName)
			Dim res As User
			Try
				res = CType(CreateObject(ds.Tables(0).Rows(0)), User)
			Catch ex As IndexOutOfRangeException
				res = Nothing
			Catch
				Throw
			End Try
			Return res
		End Function

		Public Function GetUsers() As UserCollection
			Dim dt As DataTable = GetUserList()
			Dim uc As New UserCollection
			' Sorting the table's default view makes the collection follow DisplayName order, not
			' the order the rows were read in.
			dt.DefaultView.Sort = "DisplayName"
			For Each drv As DataRowView In dt.DefaultView
				Dim u As User = CType(CreateObject(drv.Row), User)
				uc.Add(u)
			Next
			Return uc
		End Function

		Public Function GetUserList() As DataTable
			' The list is fetched through the XMLSourceCommand class, with the list name as its
			' only argument.
			Dim ds As DataSet = storage.ExecuteCommand("XMLSourceCommand", "GetUserList")
			Return ds.Tables(0)
		End Function

		Public Function GetProjectUserByID(ByVal userID As Integer, ByVal projectID As Integer) As User
			Dim ds As DataSet = storage.ExecuteCommand("sp_GetProjectUserByID", userID, projectID)
			Try
				Return CType(CreateObject(ds.Tables(0).Rows(0)), User)
			Catch ex As IndexOutOfRangeException
				' The message carries both key parts, e.g. user 5 in project 12 gives "... complex
				' key: 5 12".
				Throw New ObjectNotFoundException(GetType(User), "TT_ProjectMembers, complex key: " & userID.ToString & " " & projectID.ToString, Me)
			Catch
				Throw
			End Try
		End Function

		''' <summary>
		''' Authenticates user
		''' </summary>
		''' <param name="userName">User Name</param>
		''' <param name="password">password</param>
		''' <returns>User Name or <c>String.Empty</c> if user is not authenticated</returns>
		Public Function Authenticate(ByVal userName As String, ByVal password As String) As String
			Dim ds As DataSet = storage.ExecuteCommand("TT_CheckUserLogin", userName, password, True)
			' Exactly one row means authenticated. Zero rows and several rows both return
			' String.Empty.
			If ds.Tables(0).Rows.Count = 1 Then
				Return CType(ds.Tables(0).Rows(0)("UserName"), String)
			Else
				Return String.Empty
			End If
		End Function


		''' <summary>
		''' Checks if user is related to tasks
		''' </summary>
		''' <param name="aiUserID"> </param>
		''' <returns> True if user has tasks, false if has not </returns>
		Public Function HasTask(ByVal aiUserID As Integer) As Boolean
			' The first argument selects what is counted: 0 here, with 1, 2, 3 and 4 in the
			' methods below. Any nonzero count means related.
			Return storage.ExecuteCommand("sp_RelatedObjectCountForUser", 0, aiUserID) <> 0
		End Function


		''' <summary>
		''' Checks if user is related to bugs
		''' </summary>
		''' <param name="aiUserID"> </param>
		''' <returns> True if user has bugs, false if has not </returns>
		Public Shared Function HasBug(ByVal aiUserID As Integer) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForUser", 1, aiUserID) <> 0
		End Function


		''' <summary>
		''' Checks if user is related to bugs as open/close by, (not as owner)
		''' </summary>
		''' <param name="aiUserID"> </param>
		''' <returns> True if user has bugs, false if has not </returns>
		Public Shared Function HasBugOpenCloseBy(ByVal aiUserID As Integer) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForUser", 4, aiUserID) <> 0
		End Function


		''' <summary>
		''' Checks if user has time entry
		''' </summary>
		''' <param name="aiUserID"> </param>
		''' <returns> True if user has time entry, false if has not </returns>
		Public Shared Function HasTimeEntry(ByVal aiUserID As Integer) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForUser", 2, aiUserID) <> 0
		End Function

		''' <summary>
		''' Checks if user is assigned to some projects
		''' </summary>
		''' <param name="aiUserID"> </param>
		''' <returns> True if user is assigned to projects, false if has not </returns>
		Public Shared Function HasProject(ByVal aiUserID As Integer) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForUser", 3, aiUserID) <> 0
		End Function

		''' <summary>
		''' Checks if given project member has some bugs
		''' </summary>
		''' <param name="pm">Project member to be checked</param>
		''' <returns>True if project member has bug(s)</returns>
		Public Shared Function ProjectMemberHasBugs(ByVal pm As ProjectMember) As Boolean
			' The count is limited to one user within one project. pm must not be Nothing. Kind
			' codes are 0 tasks, 1 bugs, 2 time entries and 3 issues.
			Return storage.ExecuteCommand("sp_RelatedObjectCountForProjectMember", 1, pm.UserID, pm.ProjectID) <> 0
		End Function

		''' <summary>
		''' Checks if given project member has some issues
		''' </summary>
		''' <param name="pm">Project member to be checked</param>
		''' <returns>True if project member has issue(s)</returns>
		Public Shared Function ProjectMemberHasRequests(ByVal pm As ProjectMember) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForProjectMember", 3, pm.UserID, pm.ProjectID) <> 0
		End Function

		''' <summary>
		''' Checks if given project member has some tasks
		''' </summary>
		''' <param name="pm">Project member to be checked</param>
		''' <returns>True if project member has task(s)</returns>
		Public Shared Function ProjectMemberHasTasks(ByVal pm As ProjectMember) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForProjectMember", 0, pm.UserID, pm.ProjectID) <> 0
		End Function

		''' <summary>
		''' Checks if given project member has some time entries
		''' </summary>
		''' <param name="pm">Project member to be checked</param>
		''' <returns>True if project member has time entry(ies)</returns>
		Public Shared Function ProjectMemberHasTimeEntries(ByVal pm As ProjectMember) As Boolean
			Return storage.ExecuteCommand("sp_RelatedObjectCountForProjectMember", 2, pm.UserID, pm.ProjectID) <> 0
		End Function

		Public Function GetUsersWithTimeEntriesForProjects(ByVal ids As String) As DataSet
			' Nothing also compares equal to "" in Visual Basic, so both return Nothing rather
			' than an empty DataSet. Callers must check for Nothing.
			If ids = "" Then Return Nothing
			Return CType(storage.ExecuteCommand("sp_GetUsersWithTimeEntriesForProjects", True, ids), DataSet)
		End Function

#End Region

	End Class

End Namespace
