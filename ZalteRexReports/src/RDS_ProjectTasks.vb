' Builds a project task list filtered by the current user's per-project permissions. GetDataInt
' turns ProjectID into an array and splits the projects into a view-all group and a view-own
' group. It runs the base query once per group, with onlyOwnTasks False and then True, and appends
' the second table to the first. ForceOwnTasks makes the first pass request own tasks as well.
Imports ZalteRex


Public Class RDS_ProjectTasks
    Inherits ReportDataSourceCommand
    ''' <summary>
    ''' Read only by GetDataInt and set through ForceOwnTasks.
    ''' </summary>
    Private _forceOwnTasks As Boolean = False

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        Dim resProvider As Common.IResourceProvider = Common.Configuration.ResourceProvider
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
        End With
        Me.AddField("TaskID", 4)
        Me.AddField("TaskTitle", 15)
        Me.AddField("AssigneeDisplayName", 20)
        With Me.AddField("TaskType", 0)
        End With
        Me.AddField("CategoryName", 15)
        Me.AddField("StatusName", 15)
        Me.AddField("EstDuration", 10)
        With Me.AddField("EstCompletionDate", 10)
            .FormatString = "{0:d}"
        End With
        ' The default text is zero formatted with a group separator and two decimals in the
        ' current culture.
        Dim fld As RDSFieldDescription = Me.AddField("TimeOnTask", 10, RDSFieldDescription.AggregationTypeEnum.None, CSng(0).ToString("##,#0.00"))
    End Sub
    Protected Overrides Sub FillParameters()
        Me.AddParams("ProjectID", "DueDate", "UserID", "onlyOwnTasks", "CurrentUserID", "stdate", "endate", "reportType")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectTasks"
    End Function

    Protected Overrides Function GetDataInt() As System.Data.DataTable
        ' Only a non-zero scalar ID changes the ProjectTitle width; arrays and 0 leave the width
        ' as it was.
        If Not Me("ProjectID").GetType.IsArray Then
            If Me("ProjectID") <> 0 Then
                Me.FieldDescByName("ProjectTitle").Width = -1
            End If
        End If

        Dim projectIDs As Array
        If Not Me("ProjectID").GetType.IsArray() Then
            ' A scalar such as 5 becomes {5}, and 0 becomes {0}, which then goes through the same
            ' permission checks as any other ID.
            Dim singleID(0) As Integer
            singleID(0) = CType(Me("ProjectID"), Integer)
            projectIDs = singleID
        Else
            projectIDs = CType(Me("ProjectID"), Array)
        End If

        Me("onlyOwnTasks") = False

        ' Unset dates become the SqlDateTime minimum and maximum, so both queries receive a
        ' complete range.
        If Me("stdate") Is Nothing Then Me("stdate") = System.Data.SqlTypes.SqlDateTime.MinValue.Value

        If Me("endate") Is Nothing Then Me("endate") = System.Data.SqlTypes.SqlDateTime.MaxValue.Value

        Dim user As BusinessLogic.Entities.User
        user = Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(BusinessLogic.Entities.User)).Find(Me("CurrentUserID"))

        Dim projectsListAll As New ArrayList
        Dim projectsListOwn As New ArrayList
        ' ViewAllTasks is checked first. For example, IDs {3, 7, 9}, with view-all on 3 and
        ' view-own on 7, give ids {3} and idsOnlyOwn {7}, and 9 is dropped.
        For Each projectID As Integer In projectIDs
            If PermissionSystem.PermissionService.GetUserProjectPermission(user, projectID, "ViewAllTasks") Then
                projectsListAll.Add(projectID)
            ElseIf PermissionSystem.PermissionService.GetUserProjectPermission(user, projectID, "ViewOwnTasks") Then
                projectsListOwn.Add(projectID)
            End If
        Next

        Solvetix.Core.Profiler.StartItem("RDS_ProjectTasks." & Me.GetType.Name)

        ' Count - 1 is -1 for an empty list, which yields a zero-length array; both queries still
        ' run.
        Dim ids(projectsListAll.Count - 1) As Integer
        Dim idsOnlyOwn(projectsListOwn.Count - 1) As Integer
        projectsListAll.CopyTo(ids, 0)
        projectsListOwn.CopyTo(idsOnlyOwn, 0)

        Me("ProjectID") = ids
        If _forceOwnTasks Then
            Me("onlyOwnTasks") = True
        End If

        Dim dt As System.Data.DataTable = MyBase.GetDataInt()

        ' These values remain after return, so a second call on the same instance starts from the
        ' own-tasks array.
        Me("onlyOwnTasks") = True
        Me("ProjectID") = idsOnlyOwn
        Solvetix.Core.Data.SQLDataCommandHelper.AppendTable(dt, MyBase.GetDataInt())

        Solvetix.Core.Profiler.StopItem("RDS_ProjectTasks." & Me.GetType.Name)
        Return dt
    End Function

    Public Property ForceOwnTasks() As Boolean
        Get
            Return _forceOwnTasks
        End Get
        Set(ByVal Value As Boolean)
            _forceOwnTasks = Value
        End Set
    End Property

#End Region
End Class
