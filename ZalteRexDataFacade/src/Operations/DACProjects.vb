' Reads project data and a few project-related lookups for the custom-fields mapper base. Most
' results are raw DataTables from stored procedures or SQL text run through one shared storage
' proxy. GetProjects builds Project objects from the unfiltered TT_Projects query and drops
' completed ones when asked. The shared mapper properties fetch the user, category and status
' mappers from MapperRegistry by entity type on every access.
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Mapping
Imports Solvetix.Core

Namespace Operations
	Public Class DACProjects
		Inherits CustomFieldsMapper
		Private Shared ReadOnly storage As StorageProxy  = StorageProxy.Storage

		#Region " Generated code "
		
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.ProjectCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.Project"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "ProjectID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_Projects"
            End Get
        End Property

        ''' <summary>
        ''' Each access looks the mapper up again and casts it; a registry entry of another class
        ''' makes DirectCast throw.
        ''' </summary>
        Public Shared ReadOnly Property UserMapper() As DACUsers
            Get
                Return DirectCast(MapperRegistry.GetMapper(GetType(User)), DACUsers)
            End Get
        End Property

        Public Shared ReadOnly Property CategoryMapper() As DACCategories
            Get
                Return DirectCast(MapperRegistry.GetMapper(GetType(Category)), DACCategories)
            End Get
        End Property

        Public Shared ReadOnly Property StatusMapper() As DACStatuses
            Get
                Return DirectCast(MapperRegistry.GetMapper(GetType(Status)), DACStatuses)
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Project)
            End Get
        End Property

#End Region

		Public Function GetProjects(ByVal abIncludeCompleted As Boolean) As ProjectCollection
			Dim ds As DataTable
			ds = GetFilteredProjectList(Nothing)
			Dim projectCollxn As New ProjectCollection
			For Each oDr As DataRow In ds.Rows
				Dim oProject As Project = DirectCast(CreateObject(oDr), Project)
				' A completed project is found by the exact status name. And evaluates both sides,
				' so ProjectStatus.Name is read for every project, even when completed ones are
				' included.
				If (Not abIncludeCompleted) And (oProject.ProjectStatus.Name = "Completed") Then
					Continue For
				End If
				projectCollxn.Add(oProject)
			Next
			Return projectCollxn

		End Function

		''' <summary>
		''' Nothing selects all projects; any array, even an empty one, takes the filtered branch.
		''' The first argument is the literal TextCommand, followed by SQL text and a parameter
		''' array in which the ID array fills the single ? placeholder.
		''' </summary>
		Public Function GetFilteredProjectList(ByVal allowedIDList As Integer()) As DataTable

            Dim ds As DataSet
            If Not allowedIDList Is Nothing Then
                ds = storage.ExecuteCommand("TextCommand", "SELECT * FROM TT_Projects WHERE ProjectID IN ?", New Object() {allowedIDList})
            Else
                ds = storage.ExecuteCommand("TextCommand", "SELECT * FROM TT_Projects", New Object() {})
            End If
            Return ds.Tables(0)
		End Function

        ''' <summary>
        ''' Uses the same Nothing-versus-array branching as GetFilteredProjectList, run against
        ''' vwProjects instead of TT_Projects.
        ''' </summary>
        Public Function GetFilteredProjectListWithManagers(ByVal allowedIDList As Integer()) As DataTable

            Dim ds As DataSet
            If Not allowedIDList Is Nothing Then
                ds = storage.ExecuteCommand("TextCommand", "SELECT * FROM vwProjects WHERE ProjectID IN ?", New Object() {allowedIDList})
            Else
                ds = storage.ExecuteCommand("TextCommand", "SELECT * FROM vwProjects", New Object() {})
            End If
            Return ds.Tables(0)
        End Function

		''' <summary>
		''' The ID array and flag go straight to the procedure with no check for Nothing, unlike the
		''' two SELECT-based methods.
		''' </summary>
		Public Function TGGetFilteredProjectList(ByVal allowedIDList As Integer(),ByVal showCompleted As Boolean)As DataTable
			Dim ds As DataSet
			ds = storage.ExecuteCommand("sp_TGGetProjects", allowedIDList,showCompleted)
			Return ds.Tables(0)
		End Function

		''' <summary>
		''' Calls the same procedure as DACPriorities.GetPrioritiesList.
		''' </summary>
		Public Function GetDefaultPriorityList() As DataTable
            Dim ds As DataSet = DirectCast(storage.ExecuteCommand("sp_GetDefaultPriorities"), DataSet)
			Return ds.Tables(0)
		End Function

		Public Function GetCountOfProjectEntities() As DataTable
            Dim ds As DataSet = DirectCast(storage.ExecuteCommand("sp_GetProjectEntities"), DataSet)
			Return ds.Tables(0)
		End Function

        ''' <summary>
        ''' Only ProjectID is read from proj, and proj is never reassigned here.
        ''' </summary>
        Public Sub UpdateCategoriesForBugsAndReqs(ByVal bugCategoryID As Integer, ByVal reqCategoryID As Integer, ByRef proj As Project)
            storage.ExecuteCommand("sp_UpdateCategoriesForBugsAndReqs", bugCategoryID, reqCategoryID, proj.ProjectID)
        End Sub

        Public Function RequestProjectMemberList(ByVal projectID As Integer) As DataTable
            Return DirectCast(storage.ExecuteCommand("sp_GetProjectMembers", projectID), DataSet).Tables(0)
        End Function

	End Class

End Namespace
