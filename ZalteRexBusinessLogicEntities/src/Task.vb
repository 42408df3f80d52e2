' Represents a work item from TT_Tasks, where TaskType tells whether it is a task, bug, request or
' time entry. Assignees, attachments and subtasks are 1-to-N references. Each DataCommandReference
' attribute on the class names a reference, the stored command that loads it and a private method
' that supplies its parameters, and the matching property calls Load1toNReference with that name.
' The related project, category, status, priority and parent are looked up through mappers on
' every read. Clone copies an item along with its assignees and attachments, and CompareTo reports
' which groups of fields differ as bit flags rather than as an order.
Imports ZalteRex.PermissionSystem
Imports System.Text.RegularExpressions
Imports Solvetix.Core
Imports Solvetix.Core.Attributes

<Solvetix.Core.Mapping.DataCommandReference(GetType(User), "Assignees", "ZalteRex.DataFacade.MySQLStorage.sp_GetTaskAssignees,ZalteRex.DataFacade", "getassignees_GetParameters")> _
<TableMapping("TT_Tasks")> _
<Solvetix.Core.Mapping.DataCommandReference(GetType(Attachment), "TaskAttachments", "ZalteRex.DataFacade.MySQLStorage.sp_ReadObjectAttaches,ZalteRex.DataFacade", "default_GetAttachParameters")> _
<Solvetix.Core.Mapping.DataCommandReference(GetType(Task), "Subtasks", "ZalteRex.DataFacade.MySQLStorage.sp_GetTasks,ZalteRex.DataFacade", "getsubtasks_GetParameters")> _
Public Class Task
	Inherits Entity
	Implements ICloneable

    Public Enum BillingTypeEnum
        None = 0
        HourlyRate = 1
        FixedCost = 2
    End Enum

    Private _billable As Boolean
    Private _billType As BillingTypeEnum
    Private _amount As Decimal

#Region "Properties"

    <SimpleFieldMapping("Billable")> _
     <DisplayName("Billable")>
    Public Property Billable() As Boolean
        Get
            Return _billable
        End Get
        Set(ByVal Value As Boolean)
            _billable = Value
        End Set
    End Property

    <SimpleFieldMapping("BillType")> _
     <DisplayName("BillingType")>
    Public Property BillingType() As BillingTypeEnum
        Get
            Return _billType
        End Get
        Set(ByVal Value As BillingTypeEnum)
            _billType = Value
        End Set
    End Property

    <SimpleFieldMapping("Amount")> _
     <DisplayName("Amount")>
    Public Property Amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal Value As Decimal)
            _amount = Value
        End Set
    End Property

#End Region

#Region "---------------Attachments--------------"

    ''' <summary>
    ''' Named by string in the class attribute for "Assignees", so its name must stay the same as
    ''' that string; the single parameter is this task's ID.
    ''' </summary>
    Private Function getassignees_GetParameters() As Object()
        Dim prams(0) As Object
        prams(0) = TaskID
        Return prams
    End Function

    ''' <summary>
    ''' Parameters for the "Subtasks" command, in this order: the project ID first, then this task's
    ''' ID.
    ''' </summary>
    Private Function getsubtasks_GetParameters() As Object()
        Dim prams(1) As Object
        prams(0) = ProjectID
        prams(1) = TaskID
        Return prams
    End Function

    ''' <summary>
    ''' The second parameter marks the parent as a task, so for task 42 the array holds 42 followed
    ''' by Attachment.ParentTypeEnum.Task.
    ''' </summary>
    Private Function default_GetAttachParameters() As Object
        Dim prams(1) As Object
        prams(0) = TaskID
        prams(1) = Attachment.ParentTypeEnum.Task
        Return prams
    End Function

    <DisplayName("Attachments", False)> _
    Public ReadOnly Property Attachments() As AttachmentCollection
        Get
            ' The reference name must match "TaskAttachments" in the class attribute, and the
            ' DirectCast needs the loader to return an AttachmentCollection.
            Return DirectCast(Load1toNReference("TaskAttachments"), AttachmentCollection)
        End Get
    End Property
#End Region

#Region "SubTasks"

    <DisplayName("SubTasks", False)> _
    Public ReadOnly Property Tasks() As TaskCollection
        Get
            ' Loads through the "Subtasks" command using getsubtasks_GetParameters; the DirectCast
            ' needs a TaskCollection.
            Return DirectCast(Load1toNReference("Subtasks"), TaskCollection)
        End Get
    End Property

#End Region

#Region "Task Basic fields"

    Private _TaskID As Integer
    <DisplayName("TaskID")> _
    <PrimaryKeyMapping("TaskID")> _
    Public Property TaskID() As Integer
        Get
            Return _TaskID
        End Get
        Set(ByVal Value As Integer)
            _TaskID = Value
        End Set
    End Property

    Private _title As String
    <DisplayName("Title")> _
    <SimpleFieldMapping("Title")> _
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property

    Private _catID As Integer

    <ForeignKeyMapping("CategoryID", "TT_Categories", "CategoryID")> _
    <DisplayName("CategoryID")> _
    Public Property CategoryID() As Integer
        Get
            Return _catID
        End Get
        Set(ByVal Value As Integer)
            _catID = Value
        End Set
    End Property

    ''' <summary>
    ''' Cuts the text to 50 characters and appends " ...". An 80-character description gives 54
    ''' characters, and one of 50 or fewer is returned unchanged. Nothing is returned as is.
    ''' </summary>
    Public ReadOnly Property ShortDescription() As String
        Get
            Return IIf(Len(Description) > 50, Left(Description, 50) & " ...", Description)
        End Get
    End Property

    Private _Description As String

    <SimpleFieldMapping("Description")> _
     <DisplayName("Description")> _
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal Value As String)
            _Description = Value
            ' Resets the tag-free cache so DescriptionWithoutTags recomputes from the new text.
            _descriptionWithoutTags = String.Empty
        End Set
    End Property

    Private Function RemoveTags(ByVal text As String)
        ' A lazy match from a < to the nearest >, across line breaks, removes any such span and
        ' not only real tags: "<b>Fix</b> now" gives "Fix now", and "1 < 2 and 3 > 2" gives "1
        ' 2".
        Const Pattern As String = "</?.+?>"
        Const TagOptions As RegexOptions = RegexOptions.Singleline Or RegexOptions.IgnoreCase
        Dim rx As New Regex(Pattern, TagOptions)
        Dim result As String
        ' Regex.Replace throws ArgumentNullException when text is Nothing, so a task whose
        ' Description was never set fails here.
        result = rx.Replace(text, "")
        Return result
    End Function

    Private _descriptionWithoutTags As String = String.Empty
    <DisplayName("DescriptionWithoutTags")> _
    Public ReadOnly Property DescriptionWithoutTags() As String
        Get
            ' The empty string doubles as the not-yet-computed marker, so a description that
            ' strips down to nothing is recomputed on every read.
            If (_descriptionWithoutTags = String.Empty) Then
                _descriptionWithoutTags = RemoveTags(Description)
            End If
            Return _descriptionWithoutTags
        End Get
    End Property

    Private _ParentID As Integer
    <DisplayName("ParentID")> _
    <SimpleFieldMapping("ParentID")> _
    Public Property ParentID() As Integer
        Get
            Return _ParentID
        End Get
        Set(ByVal Value As Integer)
            _ParentID = Value
        End Set
    End Property

    Private _ProjectID As Integer
    <ForeignKeyMapping("ProjectID", "TT_Projects", "ProjectID")> _
    <DisplayName("ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return _ProjectID
        End Get
        Set(ByVal Value As Integer)
            _ProjectID = Value
        End Set
    End Property

    Private _Status As Integer
    ''' <summary>
    ''' A status number within the task's kind; TaskStatus finds the matching Status row from both
    ''' TaskType and this number.
    ''' </summary>
    <ForeignKeyMapping("Status", "DD_Statuses", "Number")> _
    Public Property Status() As Integer
        Get
            Return _Status
        End Get
        Set(ByVal Value As Integer)
            _Status = Value
        End Set
    End Property

    Private _EstCompletionDate As DateTime
    <SimpleFieldMapping("EstCompletionDate")> _
    <DisplayName("EstCompletionDate")> _
    Public Property EstCompletionDate() As Date
        Get
            Return _EstCompletionDate
        End Get
        Set(ByVal Value As Date)
            _EstCompletionDate = Value
        End Set
    End Property

    Private _startDate As Date
    <SimpleFieldMapping("StartDate")> _
    <DisplayName("StartDate")> _
    Public Property StartDate() As Date
        Get
            Return _startDate
        End Get
        Set(ByVal Value As Date)
            _startDate = Value
        End Set
    End Property


    Private _EstDuration As Decimal
    <DisplayName("EstDuration")> _
    <SimpleFieldMapping("EstDuration")> _
    Public Property EstDuration() As Decimal
        Get
            Return _EstDuration
        End Get
        Set(ByVal Value As Decimal)
            _EstDuration = Value
        End Set
    End Property

    Private _percentCompleted As Integer
    <DisplayName("PercentCompleted")> _
    <SimpleFieldMapping("PercentCompleted")> _
    Public Property PercentCompleted() As Integer
        Get
            Return _percentCompleted
        End Get
        Set(ByVal Value As Integer)
            _percentCompleted = Value
        End Set
    End Property
    Public Enum TaskPriorityEnum
        Urgent = 1
        High = 2
        Medium = 3
        Low = 4
    End Enum


    ''' <summary>
    ''' Stored as the enum but exposed as Integer; CType does not check the range, so a value such
    ''' as 9 is kept and returned unchanged.
    ''' </summary>
    Private _priority As TaskPriorityEnum

    <ForeignKeyMapping("Priority", "DD_Priorities", "Number")> _
    Public Property Priority() As Integer
        Get
            Return _priority
        End Get
        Set(ByVal Value As Integer)
            _priority = CType(Value, TaskPriorityEnum)
        End Set
    End Property
#End Region


    '----------------------------------------------------------------
    '----------Inherited Common Properties This Will Have------------
    '----------------------------------------------------------------

    Public Overrides Property ID() As Object
        Get
            Return TaskID
        End Get
        Set(ByVal Value As Object)
            TaskID = CType(Value, Integer)
        End Set
    End Property

    ''' <summary>
    ''' The copy receives every listed field except TaskID, so it keeps ID 0; setting Description
    ''' through the property also resets the copy's tag-free cache.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newTask As New Task
        With newTask
            .CategoryID = Me.CategoryID
            .Description = Me.Description
            .EstCompletionDate = Me.EstCompletionDate
            .EstDuration = Me.EstDuration
            .StartDate = Me.StartDate
            .ParentID = Me.ParentID
            .ProjectID = Me.ProjectID
            .Status = Me.Status
            .Title = Me.Title
            .Priority = Me.Priority
            .TaskType = Me.TaskType
            .Amount = Me.Amount
            .BugType = Me.BugType
            .PercentCompleted = Me.PercentCompleted
            .Billable = Me.Billable
            .BillingType = Me.BillingType
            Dim assignee As User
            ' Assignees are added as the same User objects, while each attachment is cloned; the
            ' Contains checks skip entries already in the copy's own lists, which are loaded
            ' through Load1toNReference for the copy.
            For Each assignee In Me.Assignees
                If Not .Assignees.Contains(assignee) Then
                    .Assignees.Add(assignee)
                End If
            Next
            Dim attach As Attachment
            For Each attach In Me.Attachments
                If Not .Attachments.Contains(attach) Then
                    .Attachments.Add(attach.Clone())
                End If
            Next
        End With
        Return newTask
    End Function

    <DisplayName("Project", False)> _
  Public ReadOnly Property Project() As Project
        Get
            ' Looks up the project through the mapper on every read; ProjectName and IsOwner each
            ' trigger such a lookup.
            Dim m As Solvetix.Core.Mapping.MapperBase
            m = Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Project))
            Return CType(m.Find(ProjectID), Project)
        End Get
    End Property

    Public ReadOnly Property ProjectName() As String
        Get
            Return Me.Project.Name
        End Get
    End Property

    <DisplayName("Status", False)> _
    Public ReadOnly Property TaskStatus() As Status
        Get
            ' Finds the status by the text name of TaskType plus the number: a Bug with Status 5
            ' searches for the Status whose StatusTypeDescriptor is "Bug" and whose Number is 5.
            Return CType(Me.MyMapper.Find(GetType(Status), _
                         New PropertyDescriptionEntry("StatusTypeDescriptor", CType(Me.TaskType, System.Enum).ToString), _
                        New PropertyDescriptionEntry("Number", CType(Status, Object))), Status)
        End Get
    End Property

    Public ReadOnly Property StatusName() As String
        Get
            Return Me.TaskStatus.Name
        End Get
    End Property

    <DisplayName("Priority", False)> _
    Public ReadOnly Property TaskPriority() As Priority
        Get
            ' Matches the priority row by Number alone, using the integer from Priority.
            Return CType(Me.MyMapper.Find(GetType(Priority), _
                         New PropertyDescriptionEntry("Number", CType(Priority, Object))), Priority)
        End Get
    End Property

    <DisplayName("Category", False)> _
    Public ReadOnly Property Category() As Category
        Get
            ' A fresh mapper lookup by CategoryID on every read, and CategoryName goes through it
            ' as well.
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Category)).Find(CategoryID), Category)
        End Get
    End Property

    Public ReadOnly Property CategoryName() As String
        Get
            Return Me.Category.Name
        End Get
    End Property

    <DisplayName("ParentTask", False)> _
    Public ReadOnly Property ParentTask() As Task
        Get
            ' A ParentID of 0 means there is no parent; any other value is loaded through this
            ' class's own mapper.
            If ParentID <> 0 Then
                Return CType(Me.MyMapper.Find(ParentID), Task)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Function IsOwner(ByRef queryUser As User) As Boolean
        ' ProjectMember shadows UserID, so a User-typed reference would read the base property;
        ' the cast reaches the member's own UserID. Because the test is on the exact type, a class
        ' derived from ProjectMember takes the other branch.
        If (queryUser.GetType().Equals(GetType(ProjectMember))) Then
            Return IsOwner(CType(queryUser, ProjectMember).UserID)
        Else
            Return IsOwner(queryUser.UserID)
        End If
    End Function

    Public Function IsOwner(ByVal queryUserID As Integer) As Boolean
        Dim proMag As User
        ' Any manager of the task's project counts as an owner before assignees are checked, so a
        ' manager is an owner even when not assigned.
        For Each proMag In Me.Project.Managers
            If (proMag.UserID = queryUserID) Then
                Return True
            End If
        Next
        ' For non-managers, ownership rests on the assignee collection's Exists check for the ID.
        Return Me.Assignees.Exists(queryUserID)
    End Function

    <DisplayName("TaskAssignees", False)> _
    Public ReadOnly Property Assignees() As UserCollection
        Get
            Return DirectCast(Load1toNReference("Assignees"), UserCollection)
        End Get
    End Property

    Public Enum TaskTypeEnum
        All = 0
        [Task] = 1
        Bug = 2
        Request = 3
        TimeEntry = 4
    End Enum

    ''' <summary>
    ''' Its enum name is also the status kind that TaskStatus searches for, so Task, Bug and Request
    ''' match the StatusFields names spelled the same way.
    ''' </summary>
    Private _taskType As TaskTypeEnum
    <DisplayName("TaskType")> _
    <SimpleFieldMapping("TaskType")> _
    Public Property TaskType() As TaskTypeEnum
        Get
            Return _taskType
        End Get
        Set(ByVal value As TaskTypeEnum)
            _taskType = value
        End Set
    End Property

    Public Const NO_BUG_TYPE As Integer = -1

    ''' <summary>
    ''' Starts at NO_BUG_TYPE, the same -1 passed as the last argument of the mapping attribute
    ''' below.
    ''' </summary>
    Private _bugType As Integer = NO_BUG_TYPE

    <ForeignKeyMapping("BugType", "DD_BugTypes", "Number", -1)> _
    Public Property BugType() As Integer
        Get
            Return _bugType
        End Get
        Set(ByVal value As Integer)
            _bugType = value
        End Set
    End Property
    Public Enum TaskBugStatusEnum
        Open = 1
        Reviewed = 2
        Hold = 3
        Assigned = 4
        Fixed = 5
        Closed = 6
        VerifiedClosed = 7
    End Enum
    Public Enum TaskRequestStatusEnum
        Submitted = 1
        Assigned = 2
        OnHold = 3
        Completed = 4
        Cancelled = 5
    End Enum
    Public Enum TaskStatusEnum
        Hold = 1
        Development = 2
        Testing = 3
        Ready = 4
        Assigned = 5
        Late = 6
    End Enum
    Public Enum TaskChangeStatusEnum
        Unchanged = 0
        [New] = 1
        Changed = 2
    End Enum

    Public Enum TaskOriginEnum
        None = 0
        Bug = 1
        Request = 2
    End Enum

    ''' <summary>
    ''' The values are distinct bits, so CompareTo can OR them together, and 0 alone means no
    ''' compared group differs.
    ''' </summary>
    Public Enum TaskCompareResult
        Equal = 0
        SimpleField = 1
        Assignees = 4
        Status = 8
    End Enum
    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        ' Nothing counts as less than this task; an obj that is not a Task makes the cast below
        ' throw, and the Catch then returns 1.
        If obj Is Nothing Then
            Return 1
        End If
        Dim result As Integer = 0
        Try
            Dim t As Task = CType(obj, Task)
            Dim sign As Integer = 1
            result = 0
            ' Each comparison yields its group bit when the values differ and 0 when they are
            ' equal, and the bits are ORed, so differing titles and statuses give 1 Or 8 = 9.
            result = result Or GetCompareResultValue(Me.Title.CompareTo(t.Title), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.DescriptionWithoutTags.CompareTo(t.DescriptionWithoutTags), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.EstCompletionDate.CompareTo(t.EstCompletionDate), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.EstDuration.CompareTo(t.EstDuration), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.Priority.CompareTo(t.Priority), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.PercentCompleted.CompareTo(t.PercentCompleted), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.ProjectID.CompareTo(t.ProjectID), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.ParentID.CompareTo(t.ParentID), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.TaskType.CompareTo(t.TaskType), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.Amount.CompareTo(t.Amount), TaskCompareResult.SimpleField, sign)
            ' Only the calendar date of StartDate is compared, while EstCompletionDate above is
            ' compared including its time of day.
            result = result Or GetCompareResultValue(Me.StartDate.Date.CompareTo(t.StartDate.Date), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.CategoryID.CompareTo(t.CategoryID), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.BillingType.CompareTo(t.BillingType), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.Billable.CompareTo(t.Billable), TaskCompareResult.SimpleField, sign)
            result = result Or GetCompareResultValue(Me.Status.CompareTo(t.Status), TaskCompareResult.Status, sign)
            ' This is the last call that sets sign, so the sign of the whole result follows only
            ' the assignee counts: with 1 assignee here and 2 on t, a result of 4 becomes -4.
            result = result Or GetCompareResultValue(Me.Assignees.Count.CompareTo(t.Assignees.Count), TaskCompareResult.Assignees, sign)
            Dim pm As User
            ' Equal counts can still hide different people, so each of t's assignees is looked up
            ' here, and the first missing one sets the Assignees bit.
            For Each pm In t.Assignees
                If Not Me.Assignees.Contains(pm) Then
                    result = result Or TaskCompareResult.Assignees
                    Exit For
                End If
            Next
            ' The flags survive in the absolute value, and only the sign changes.
            result = result * sign
        Catch ex As Exception
            ' Any failure gives 1, including a failed cast, a Nothing Title, or a Nothing
            ' Description that makes DescriptionWithoutTags throw.
            result = 1
        End Try
        Return result
    End Function

    Private Function GetCompareResultValue(ByVal value As Integer, ByVal field As TaskCompareResult, ByRef sign As Integer) As Integer
        ' sign is reset on every call, so it only reflects the comparison passed most recently.
        sign = 1
        Dim result As TaskCompareResult = field
        If value = 0 Then
            result = TaskCompareResult.Equal
        ElseIf value < 0 Then
            sign = -1
        End If
        Return result
    End Function

    ''' <summary>
    ''' Fixed at 2 for every task, whatever its TaskType.
    ''' </summary>
    Public Overrides ReadOnly Property MDEntityID() As Integer
        Get
            Return 2
        End Get
    End Property

End Class
