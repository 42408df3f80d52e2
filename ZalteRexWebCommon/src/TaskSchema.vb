''' <summary>
''' Typed DataSet of a task's object card lookups. Merge fills the tables by name; TT_Projects,
''' TT_Categories, DD_Priorities and DD_BugTypes are typed and keyed by their id column, so merging a
''' list again updates rows instead of doubling them. TT_Users and DD_Statuses take the columns of
''' whatever is merged into them.
''' </summary>
<System.ComponentModel.DesignerCategoryAttribute("code")> _
Public Class TaskSchema
    Inherits DataSet

    Public Sub New()
        MyBase.New("TaskSchema")
        Tables.Add(New TT_ProjectsDataTable)
        Tables.Add(New TT_CategoriesDataTable)
        Tables.Add(New DD_PrioritiesDataTable)
        Tables.Add(New DD_BugTypesDataTable)
        Tables.Add(New DataTable("TT_Users"))
        Tables.Add(New DataTable("DD_Statuses"))
    End Sub

    Public ReadOnly Property TT_Projects() As TT_ProjectsDataTable
        Get
            Return CType(Tables("TT_Projects"), TT_ProjectsDataTable)
        End Get
    End Property

    Public ReadOnly Property TT_Categories() As TT_CategoriesDataTable
        Get
            Return CType(Tables("TT_Categories"), TT_CategoriesDataTable)
        End Get
    End Property

    Public ReadOnly Property DD_Priorities() As DD_PrioritiesDataTable
        Get
            Return CType(Tables("DD_Priorities"), DD_PrioritiesDataTable)
        End Get
    End Property

    Public ReadOnly Property DD_BugTypes() As DD_BugTypesDataTable
        Get
            Return CType(Tables("DD_BugTypes"), DD_BugTypesDataTable)
        End Get
    End Property

    Public ReadOnly Property TT_Users() As DataTable
        Get
            Return Tables("TT_Users")
        End Get
    End Property

    Public ReadOnly Property DD_Statuses() As DataTable
        Get
            Return Tables("DD_Statuses")
        End Get
    End Property

    ''' <summary>A table of rows keyed by an Integer column, with a Name column; For Each gives its rows.</summary>
    Public MustInherit Class KeyedNameTable
        Inherits DataTable
        Implements IEnumerable

        Protected Sub New(ByVal tableName As String, ByVal keyColumn As String)
            MyBase.New(tableName)
            Columns.Add(keyColumn, GetType(Integer))
            Columns.Add("Name", GetType(String))
            PrimaryKey = New DataColumn() {Columns(keyColumn)}
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Rows.GetEnumerator
        End Function
    End Class

    Public Class TT_ProjectsDataTable
        Inherits KeyedNameTable
        Friend Sub New()
            MyBase.New("TT_Projects", "ProjectID")
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TT_ProjectsRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(TT_ProjectsRow)
        End Function
    End Class

    Public Class TT_ProjectsRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property ProjectID() As Integer
            Get
                Return CType(Me("ProjectID"), Integer)
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return CType(Me("Name"), String)
            End Get
        End Property
    End Class

    Public Class TT_CategoriesDataTable
        Inherits KeyedNameTable
        Friend Sub New()
            MyBase.New("TT_Categories", "CategoryID")
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New TT_CategoriesRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(TT_CategoriesRow)
        End Function
    End Class

    Public Class TT_CategoriesRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property CategoryID() As Integer
            Get
                Return CType(Me("CategoryID"), Integer)
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return CType(Me("Name"), String)
            End Get
        End Property
    End Class

    Public Class DD_PrioritiesDataTable
        Inherits KeyedNameTable
        Friend Sub New()
            MyBase.New("DD_Priorities", "ID")
            Columns.Add("Number", GetType(Integer))
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New DD_PrioritiesRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(DD_PrioritiesRow)
        End Function
    End Class

    Public Class DD_PrioritiesRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property Number() As Integer
            Get
                Return CType(Me("Number"), Integer)
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return CType(Me("Name"), String)
            End Get
        End Property
    End Class

    Public Class DD_BugTypesDataTable
        Inherits KeyedNameTable
        Friend Sub New()
            MyBase.New("DD_BugTypes", "ID")
            Columns.Add("Number", GetType(Integer))
        End Sub
        Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow
            Return New DD_BugTypesRow(builder)
        End Function
        Protected Overrides Function GetRowType() As Type
            Return GetType(DD_BugTypesRow)
        End Function
    End Class

    Public Class DD_BugTypesRow
        Inherits DataRow
        Friend Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub
        Public ReadOnly Property Number() As Integer
            Get
                Return CType(Me("Number"), Integer)
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return CType(Me("Name"), String)
            End Get
        End Property
    End Class
End Class
