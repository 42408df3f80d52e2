''' <summary>
''' Typed DataSet of a time entry's object card. TT_Projects (ProjectID, Name) and TT_Tasks
''' (TaskID, ProjectID, Title) are keyed by their id; the other tables merged in keep their own
''' columns.
''' </summary>
<System.ComponentModel.DesignerCategoryAttribute("code")> _
Public Class TimeEntrySchema
    Inherits DataSet

    Public Sub New()
        MyBase.New("TimeEntrySchema")
        Tables.Add(New TT_ProjectsDataTable)
        Tables.Add(New TT_TasksDataTable)
    End Sub

    Public ReadOnly Property TT_Projects() As TT_ProjectsDataTable
        Get
            Return CType(Tables("TT_Projects"), TT_ProjectsDataTable)
        End Get
    End Property

    Public ReadOnly Property TT_Tasks() As TT_TasksDataTable
        Get
            Return CType(Tables("TT_Tasks"), TT_TasksDataTable)
        End Get
    End Property

    Public Class TT_ProjectsDataTable
        Inherits DataTable
        Friend Sub New()
            MyBase.New("TT_Projects")
            Columns.Add("ProjectID", GetType(Integer))
            Columns.Add("Name", GetType(String))
            PrimaryKey = New DataColumn() {Columns("ProjectID")}
        End Sub
        Public Function FindByProjectID(ByVal ProjectID As Integer) As DataRow
            Return Rows.Find(ProjectID)
        End Function
    End Class

    Public Class TT_TasksDataTable
        Inherits DataTable
        Friend Sub New()
            MyBase.New("TT_Tasks")
            Dim key As DataColumn = Columns.Add("TaskID", GetType(Integer))
            ' New rows get ids -1, -2, ... until the caller sets the real one.
            key.AutoIncrement = True
            key.AutoIncrementSeed = -1
            key.AutoIncrementStep = -1
            Columns.Add("ProjectID", GetType(Integer))
            Columns.Add("Title", GetType(String))
            PrimaryKey = New DataColumn() {key}
        End Sub

        Public Function FindByTaskID(ByVal TaskID As Integer) As TT_TasksRow
            Return CType(Rows.Find(TaskID), TT_TasksRow)
        End Function

        ''' <summary>Adds a task of the given project row (none leaves ProjectID null).</summary>
        Public Function AddTT_TasksRow(ByVal parentTT_ProjectsRow As DataRow, ByVal Title As String) As TT_TasksRow
            Dim row As TT_TasksRow = CType(NewRow(), TT_TasksRow)
            If Not parentTT_ProjectsRow Is Nothing Then row("ProjectID") = parentTT_ProjectsRow("ProjectID")
            row("Title") = Title
            Rows.Add(row)
            Return row
        End Function

        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TT_TasksRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(TT_TasksRow)
        End Function
    End Class

    Public Class TT_TasksRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public Property TaskID() As Integer
            Get
                Return CType(Me("TaskID"), Integer)
            End Get
            Set(ByVal Value As Integer)
                Me("TaskID") = Value
            End Set
        End Property
    End Class
End Class
