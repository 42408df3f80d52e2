#Region "Imports"
Imports Solvetix.Core.Attributes

#End Region


''' <summary>
''' The <c>TimeEntry</c> class represents the atomic unit for logging
''' work against a project.
''' </summary>
<TableMapping("TT_EntryLog")> _
Public Class TimeEntry : Inherits Entity
#Region "Constructors"

    ''' <summary>
    ''' Leaves every field at its type default: IDs 0, Billable False, Description Nothing.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Sets every field shown except TaskID and Billable, which stay 0 and False.
    ''' </summary>
    Public Sub New(ByVal entryLogID As Integer, ByVal userID As Integer, ByVal ProjectID As Integer, ByVal CategoryID As Integer, ByVal EntryDate As Date, ByVal Description As String, ByVal Duration As Decimal)

        _entryLogID = entryLogID
        _userID = userID
        _projectID = ProjectID
        _categoryID = CategoryID
        _entryDate = EntryDate
        _description = Description
        _duration = Duration

    End Sub

#End Region

#Region "EntryLogID As Integer"

    Private _entryLogID As Integer

    ''' <summary>
    ''' EntryLogID is the primary key, and ID reads and writes it.
    ''' </summary>
    <PrimaryKeyMapping("EntryLogID")> _
    Public Property EntryLogID() As Integer
        Get
            Return _entryLogID
        End Get
        Set(ByVal Value As Integer)
            _entryLogID = Value
        End Set
    End Property

#End Region

#Region "ProjectID As Integer"

    Private _projectID As Integer

    <ForeignKeyMapping("ProjectID", "TT_Projects", "ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return _projectID
        End Get
        Set(ByVal Value As Integer)
            _projectID = Value
        End Set
    End Property

    ''' <summary>
    ''' Each read runs a new lookup by ProjectID through the mapper registry; the result is not
    ''' cached, unlike EntryTask.
    ''' </summary>
    Public ReadOnly Property Project() As Project
        Get
            Dim pj As Project = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Project)).Find(ProjectID), Project)
            Return pj
        End Get
    End Property

#End Region

#Region "TaskID As Integer"

    Private _taskID As Integer
    ''' <summary>
    ''' Only EntryTask uses this cache: it is filled on the first read and kept afterwards, while
    ''' Task looks up afresh on each read.
    ''' </summary>
    Private _task As Task

    <ForeignKeyMapping("TaskID", "TT_Tasks", "TaskID")> _
    Public Property TaskID() As Integer
        Get
            Return _taskID
        End Get
        Set(ByVal Value As Integer)
            _taskID = Value
        End Set
    End Property

#End Region

#Region "CategoryID As Integer"

    Private _categoryID As Integer

    <SimpleFieldMapping("CategoryID")> _
    Public Property CategoryID() As Integer
        Get
            ' A found task's category wins over the stored value. Example: stored 5 and the task's
            ' category is 3, so this returns 3. The stored value is used only when the lookup
            ' yields Nothing, and every read runs that lookup.
            If Not Me.Task Is Nothing Then Return Me.Task.CategoryID Else Return _categoryID
        End Get
        Set(ByVal Value As Integer)
            _categoryID = Value
        End Set
    End Property

#End Region

#Region "Description As String"

    Private _description As String

    <SimpleFieldMapping("Description")> _
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

#End Region

#Region "ShortDescription As String"

    Public ReadOnly Property ShortDescription() As String
        Get
            ' Cuts at 60 characters. A 75-character description becomes its first 60 characters
            ' plus " ..."; 60 or fewer are returned unchanged. Len(Nothing) is 0, so Nothing
            ' passes through.
            Return IIf(Len(Description) > 60, Microsoft.VisualBasic.Left(Description, 60) & " ...", Description)
        End Get
    End Property

#End Region

#Region "Billable As Boolean"

    Private _billable As Boolean

    <SimpleFieldMapping("Billable")> _
    Public Property Billable() As Boolean
        Get
            Return _billable
        End Get
        Set(ByVal Value As Boolean)
            _billable = Value
        End Set
    End Property

#End Region

#Region "Duration As Decimal"

    Private _duration As Decimal

    <SimpleFieldMapping("Duration")> _
    Public Property Duration() As Decimal
        Get
            Return _duration
        End Get
        Set(ByVal Value As Decimal)
            _duration = Value
        End Set
    End Property

#End Region

#Region "EntryDate As Date"

    Private _entryDate As Date

    <SimpleFieldMapping("EntryDate")> _
    Public Property EntryDate() As Date
        Get
            Return _entryDate
        End Get
        Set(ByVal Value As Date)
            _entryDate = Value
        End Set
    End Property

#End Region

#Region "UserID As Integer"

    Private _userID As Integer

    <ForeignKeyMapping("UserID", "TT_Users", "UserID")> _
    Public Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property


    Public ReadOnly Property EnteredBy() As User
        Get
            Dim u As User = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(UserID), User)
            Return u
        End Get
    End Property

#End Region

#Region "Task As Task"
    ''' <summary>
    ''' Looks up by the current TaskID on every read, so a changed TaskID shows at once here.
    ''' </summary>
    Public ReadOnly Property Task() As Task
        Get
            Dim t As Task = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Task)).Find(TaskID), Task)
            Return t
        End Get
    End Property
#End Region

#Region "TaskTitle As String"
    Public ReadOnly Property EntryTask() As Task
        Get
            If _task Is Nothing Then
                _task = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Task)).Find(_taskID), Task)
            End If
            Return _task
        End Get
    End Property

    ''' <summary>
    ''' Reads through the cached EntryTask; if no task is found, reading Title raises
    ''' NullReferenceException, and ProjectName and CategoryName behave the same way.
    ''' </summary>
    Public ReadOnly Property TaskTitle() As String
        Get
            Return EntryTask.Title
        End Get
    End Property

#End Region

#Region "ProjectName As String"

    Public ReadOnly Property ProjectName() As String
        Get
            Return Project.Name
        End Get
    End Property

#End Region

#Region "CategoryName As String"

    Public ReadOnly Property TimeEntryCategory() As Category
        Get
            ' The lookup key is CategoryID, which may already come from the entry's task rather
            ' than from the stored field.
            Dim Category As Category = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Category)).Find(CategoryID), Category)
            Return Category
        End Get
    End Property

    Public ReadOnly Property CategoryName() As String
        Get
            ' Returns the category's Abbreviation, not a full name.
            Return TimeEntryCategory.Abbreviation
        End Get
    End Property

#End Region

#Region "ID As Object"

    ''' <summary>
    ''' ID exposes EntryLogID. The setter converts with CInt, so numeric values and numeric strings
    ''' are accepted, and a non-numeric value throws InvalidCastException.
    ''' </summary>
    Public Overloads Overrides Property ID() As Object
        Get
            Return EntryLogID
        End Get
        Set(ByVal Value As Object)
            EntryLogID = CInt(Value)
        End Set
    End Property

#End Region

End Class
