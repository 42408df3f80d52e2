Imports ZalteRex.BusinessLogic.Entities

''' <summary>
''' Creates a project and its tasks from a parsed Microsoft Project file (ImportXMLParser). The
''' page supplies the parsed ImportProject (GetTempProjectInfo) and the user mapping
''' (GetSelectedUserList: file resource UID -> Hashtable with "epUserID", "epRoleID").
''' </summary>
Public Class MSProjectImport
    Inherits XmlImporterBase

    Private _lastException As Exception
    Private _users As Hashtable

    ''' <summary>
    ''' The error the last Import met, or Nothing.
    ''' </summary>
    Public ReadOnly Property LastException() As Exception
        Get
            Return _lastException
        End Get
    End Property

    ''' <summary>
    ''' Mapped users become members with their chosen role; the project gets the default
    ''' categories, the first of them for bugs, requests and the imported tasks. Returns False
    ''' when there is no parsed project; an error is kept in LastException.
    ''' </summary>
    Public Overrides Function Import(ByVal performedBy As User) As Boolean
        Dim prj As ImportProject = CType(GetTempProjectInfo(), ImportProject)
        If prj Is Nothing Then Return False
        _lastException = Nothing
        _users = GetSelectedUserList()
        If _users Is Nothing Then _users = New Hashtable
        Try
            Dim members As New ProjectMemberCollection
            Dim added As New Hashtable
            For Each mapping As Hashtable In _users.Values
                Dim userID As Integer = CInt(mapping("epUserID"))
                If Not added.ContainsKey(userID) Then
                    added(userID) = True
                    Dim pm As New ProjectMember
                    pm.UserID = userID
                    pm.RoleID = CInt(mapping("epRoleID"))
                    pm.PermissionXML = CType(RoleService.Mapper.Find(pm.RoleID), Role).PermissionXML
                    members.Add(pm)
                End If
            Next

            Dim defaults As DataSet = CType(DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetDefaultCategories"), DataSet)
            Dim firstCategory As String = CStr(defaults.Tables(0).Rows(0)("Name"))
            Dim project As Project = ProjectService.AddNewProject(ProjectName, ProjectDescription, DateText(prj.EndDate), "", _
                Project.BillingTypeEnum.ResourceHourly, 0, 1, GetAutoAssignTemplate(), Nothing, members, Nothing, 0, 0, _
                Nothing, Nothing, performedBy, 0, Project.ProjectPriorityEnum.Medium, firstCategory, firstCategory)
            ProjectID = project.ProjectID
            AddTasks(prj.Tasks, 0, CType(project.Categories(0), Category).CategoryID, performedBy)
        Catch ex As Exception
            _lastException = ex
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Adds the tasks in UID order, each before its subtasks; a task that fails is skipped with
    ''' its subtasks.
    ''' </summary>
    Private Sub AddTasks(ByVal tasks As Hashtable, ByVal parentID As Integer, ByVal categoryID As Integer, ByVal performedBy As User)
        Dim uids As New ArrayList(tasks.Keys)
        uids.Sort()
        For Each uid As Object In uids
            Dim item As ImportTask = CType(tasks(uid), ImportTask)
            Dim assignees As New ArrayList
            For Each msUid As Object In item.Users.Keys
                Dim mapping As Hashtable = CType(_users(msUid), Hashtable)
                If Not mapping Is Nothing AndAlso Not assignees.Contains(CInt(mapping("epUserID"))) Then assignees.Add(CInt(mapping("epUserID")))
            Next
            Dim title As String = item.Name
            Dim failure As Exception = Nothing
            Dim newTask As Task = TaskService.AddNewTask(performedBy, IIf(item.Description = "", title, item.Description), title, _
                DateText(item.EndDate), IIf(item.Duration > 0, CStr(item.Duration), ""), ProjectID, parentID, _
                TaskStatus.DefaultStatuses.Available, categoryID, CType(assignees.ToArray(GetType(Integer)), Integer()), _
                New AttachmentCollection, False, Task.BillingTypeEnum.None, 0, DateText(item.StartDate), 0, _
                Task.TaskPriorityEnum.Medium, False, failure, Task.TaskTypeEnum.Task)
            If Not failure Is Nothing Then _lastException = failure
            If Not newTask Is Nothing AndAlso failure Is Nothing Then AddTasks(item.Tasks, newTask.TaskID, categoryID, performedBy)
        Next
    End Sub

    Private Shared Function DateText(ByVal value As Date) As String
        If value = Date.MinValue Then Return ""
        Return value.ToString()
    End Function

End Class
