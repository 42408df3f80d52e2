' Represents one post on the message board, attached to a parent object that is identified by
' ParentID together with ParentObjectType; Task is the only kind defined. Persisted values sit in
' mapped properties. The poster, project and parent are fetched through MapperRegistry on demand,
' and the project and parent are cached in private fields after the first lookup. Text is escaped
' when it is assigned and becomes line-broken HTML when read through MessageTextHTML. Clone and
' CompareTo cover the same six mapped fields, and neither uses MessageID.
Option Explicit On 
Imports Solvetix.Core
Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping

<TableMapping("TT_MessageBoard")> _
Public Class Message
    Inherits Entity
    Implements ICloneable

    Public Enum ParentTypeEnum
        Task = 1
    End Enum

    Private _projID As Integer
    Private _ID As Integer
    Private _parID As Integer
    Private _parType As ParentTypeEnum
    Private _postBy As Integer
    Private _postDate As DateTime
    Private _msgText As String

    ''' <summary>
    ''' These fields cache Project and Parent. Once filled they are not refreshed, so changing
    ''' ProjectID or ParentID afterwards still returns the earlier object.
    ''' </summary>
    Private _project As Project = Nothing
    Private _parent As Entity = Nothing

    <SimpleFieldMapping("ProjectID"), DisplayName("ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return Me._projID
        End Get
        Set(ByVal Value As Integer)
            Me._projID = Value

        End Set
    End Property

    <DisplayName("MessageTextHTML")> _
         Public ReadOnly Property MessageTextHTML() As String
        Get
            ' The MessageText setter has already escaped any angle brackets, so the only tags in
            ' the result are the inserted breaks. For example, a stored "hi&lt" followed by CR LF
            ' and "x" reads as "hi&lt<br>x".
            Return Replace(MessageText, vbCrLf, "<br>")
        End Get

    End Property


    <PrimaryKeyMapping("MessageID"), DisplayName("MessageID")> _
    Public Property MessageID() As Integer
        Get
            Return Me._ID
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property


    <SimpleFieldMapping("ParentID"), DisplayName("ParentID")> _
    Public Property ParentID() As Integer
        Get
            Return Me._parID
        End Get
        Set(ByVal Value As Integer)
            Me._parID = Value

        End Set
    End Property

    <SimpleFieldMapping("ParentType"), DisplayName("ParentType")> _
    Public Property ParentObjectType() As ParentTypeEnum
        Get
            Return Me._parType
        End Get
        Set(ByVal Value As ParentTypeEnum)
            Me._parType = Value

        End Set
    End Property

    <SimpleFieldMapping("PostedBy"), DisplayName("PostedByID")> _
    Public Property PostedByID() As Integer
        Get
            Return Me._postBy
        End Get
        Set(ByVal Value As Integer)
            Me._postBy = Value
        End Set
    End Property


    <SimpleFieldMapping("PostDate"), DisplayName("PostDate")> _
    Public Property PostDate() As DateTime
        Get
            Return Me._postDate
        End Get
        Set(ByVal Value As DateTime)
            Me._postDate = Value

        End Set
    End Property

    <SimpleFieldMapping("MessageText"), DisplayName("MessageText")> _
    Public Property MessageText() As String
        Get
            Return Me._msgText
        End Get
        Set(ByVal Value As String)
            ' Replace is called on the value, so it must not be Nothing. For example, "a<b>"
            ' is stored as "a&ltb&gt". The result contains no angle brackets, so assigning it
            ' a second time leaves it unchanged.
            Value = Value.Replace("<", "&lt").Replace(">", "&gt")
            Me._msgText = Value
        End Set
    End Property

    Public Overrides Property ID() As Object
        Get
            Return Me.MessageID

        End Get
        Set(ByVal Value As Object)
            Me.MessageID = CInt(Value)
        End Set
    End Property

    <DisplayName("PostedBy", False)> _
          Public ReadOnly Property PostedBy() As User
        Get
            ' The user is not cached: every read, including each PostedByName call, runs a fresh
            ' Find on the User mapper with PostedByID.
            Return DirectCast(MapperRegistry.GetMapper(GetType(User)).Find(Me.PostedByID), User)
        End Get
    End Property

    Public ReadOnly Property PostedByName() As String
        Get
            Return PostedBy.DisplayName
        End Get
    End Property

    <DisplayName("Project", False)> _
    Public ReadOnly Property Project() As Project
        Get
            If Me._project Is Nothing Then
                Me._project = DirectCast(MapperRegistry.GetMapper(GetType(Project)).Find(Me.ProjectID), Project)
            End If

            Return Me._project
        End Get

    End Property

    <DisplayName("Parent", False)> _
         Public Overrides Property Parent() As Interfaces.IDomainObject
        Get
            If Me._parent Is Nothing Then

                ' Only a Task parent is resolved here. For any other ParentObjectType value the
                ' field stays Nothing unless a caller has set Parent directly.
                Select Case Me.ParentObjectType
                    Case ParentTypeEnum.Task
                        Me._parent = MapperRegistry.GetMapper(GetType(Task)).Find(Me.ParentID)

                End Select
            End If

            Return Me._parent

        End Get
        Set(ByVal Value As Interfaces.IDomainObject)
            Me._parent = Value
        End Set
    End Property

    Public ReadOnly Property ProjectName() As String
        Get
            Return Project.Name
        End Get
    End Property

    <DisplayName("PostedToTitle")> _
        Public ReadOnly Property PostedToTitle() As String
        Get
            Select Case Me.ParentObjectType
                Case ParentTypeEnum.Task
                    ' Joins the task's TaskType text and its Title with ": ". Parent is read
                    ' twice, but the second read reuses the cached parent.
                    Return DirectCast(Me.Parent, Task).TaskType.ToString + ": " + DirectCast(Me.Parent, Task).Title
            End Select
        End Get
    End Property

    <DisplayName("PostedToURL")> _
    Public ReadOnly Property PostedToURL() As String
        Get
            Dim url As String
            Select Case Me.ParentObjectType
                Case ParentTypeEnum.Task
                    ' For a Task parent with ParentID 42, the result is "TaskDetails.aspx?id=42".
                    url = "TaskDetails.aspx?id="
            End Select
            Return url + CStr(Me.ParentID)
        End Get
    End Property

    Public Function Clone() As Object Implements ICloneable.Clone
        ' The copy has MessageID 0 and empty caches, so it points at the same parent and project
        ' but has no key of its own.
        Dim cloneobj As New Message
        With cloneobj
            .MessageText = MessageText
            .PostDate = PostDate
            .PostedByID = PostedByID
            .ProjectID = ProjectID
            .ParentID = ParentID
            .ParentObjectType = ParentObjectType
        End With
        Return cloneobj

    End Function

    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        If obj Is Nothing Then Return 1
        Dim res As Integer = 0
        Dim m As Message
        Const ReturnValIfTypeFailed As Integer = 1
        ' Fields are compared in a fixed order, starting with the text, and the first difference
        ' decides the result. Two messages with equal text and parent type but ParentID 3 versus 5
        ' give a negative result without the dates being checked. MessageID is never compared, so
        ' two stored posts with identical fields compare as 0.
        Try
            'cast
            m = DirectCast(obj, Message)
            'get compare result
            res = Me.MessageText.CompareTo(m.MessageText)
            If res <> 0 Then Return res
            res = Me.ParentObjectType.CompareTo(m.ParentObjectType)
            If res <> 0 Then Return res
            res = Me.ParentID.CompareTo(m.ParentID)
            If res <> 0 Then Return res
            res = Me.PostDate.CompareTo(m.PostDate)
            If res <> 0 Then Return res
            res = Me.PostedByID.CompareTo(m.PostedByID)
            If res <> 0 Then Return res
            res = Me.ProjectID.CompareTo(m.ProjectID)
            If res <> 0 Then Return res
        Catch e As Exception
            ' A non-Message argument makes DirectCast throw, and so does a Nothing MessageText on
            ' this instance. Both cases end here and return 1, the same value a null argument
            ' gets.
            res = ReturnValIfTypeFailed
        End Try
        Return res
    End Function
End Class
