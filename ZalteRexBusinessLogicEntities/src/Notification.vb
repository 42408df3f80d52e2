' Describes one notification rule stored in NF_Notifications: its project, whether it is enabled,
' and the ProjectMembers and AssignedUsers flags. Respondents (users) and Actions are declared by
' the two DataCommandReference entries, each naming a stored procedure and the parameter method
' default_GetParameters. They are loaded on first read and then held in fields. Subject and
' Message have no mapping attribute and are composed in memory, and SetSubject folds a subject
' into the message text.
Option Explicit On 
Imports Solvetix.Core
Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping
Imports ZalteRex.PermissionService

<DataCommandReference(GetType(User), "NotificationUsers", "ZalteRex.DataFacade.MySQLStorage.sp_GetAdditionalRespondents,ZalteRex.DataFacade", "default_GetParameters")> _
<DataCommandReference(GetType(Action), "NotificationActions", "ZalteRex.DataFacade.MySQLStorage.sp_GetActionsForNotification,ZalteRex.DataFacade", "default_GetParameters")> _
<TableMapping("NF_Notifications")> _
Public Class Notification
    Inherits Entity
    Implements ICloneable

    Private _notificationID As Integer = 0
    ''' <summary>
    ''' A new rule starts enabled, with ProjectMembers True, AssignedUsers False, NotificationID 0
    ''' and ProjectID -1, until the mapper or a caller fills them.
    ''' </summary>
    Private _projectID As Integer = -1
    Private _enabled As Boolean = True
    Private _title As String
    Private _projectMembers As Boolean = True
    Private _assignedUsers As Boolean = False
    Private _respondents As UserCollection = Nothing
    Private _actions As ActionCollection = Nothing
    Private _subject As String = ""
    Public standartMsg As Boolean = True
    Private _message As String = ""

    ''' <summary>
    ''' Supplies the single stored-procedure argument for both references above, and the attributes
    ''' name it by string. A notification with ID 8 yields {8}, so a rename must be mirrored in
    ''' those attributes.
    ''' </summary>
    Private Function default_GetParameters() As Object()
        Dim res(0) As Object
        res(0) = Me.NotificationID
        Return res
    End Function

    <PrimaryKeyMapping("NotificationID")> _
    Public Property NotificationID() As Integer
        Get
            Return Me._notificationID
        End Get
        Set(ByVal Value As Integer)
            Me._notificationID = Value
        End Set
    End Property

    <SimpleFieldMapping("ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return Me._projectID
        End Get
        Set(ByVal Value As Integer)
            Me._projectID = Value
        End Set
    End Property

    <SimpleFieldMapping("Enabled")> _
    Public Property Enabled() As Boolean
        Get
            Return Me._enabled
        End Get
        Set(ByVal Value As Boolean)
            Me._enabled = Value
        End Set
    End Property

    <SimpleFieldMapping("Title")> _
    Public Property Title() As String
        Get
            Return Me._title
        End Get
        Set(ByVal Value As String)
            Me._title = Value
        End Set
    End Property

    <SimpleFieldMapping("PM")> _
    Public Property ProjectMembers() As Boolean
        Get
            Return Me._projectMembers
        End Get
        Set(ByVal Value As Boolean)
            Me._projectMembers = Value
        End Set
    End Property

    <SimpleFieldMapping("AU")> _
    Public Property AssignedUsers() As Boolean
        Get
            Return Me._assignedUsers
        End Get
        Set(ByVal Value As Boolean)
            Me._assignedUsers = Value
        End Set
    End Property

    Public Property Respondents() As UserCollection
        Get
            ' Respondents and Actions both load on the first read and are kept afterwards.
            ' Assigning either property replaces the cache, and assigning Nothing makes the next
            ' read load again.
            If Me._respondents Is Nothing Then
                Me._respondents = DirectCast(Me.Load1toNReference("NotificationUsers"), UserCollection)
            End If

            Return Me._respondents
        End Get
        Set(ByVal Value As UserCollection)
            Me._respondents = Value
        End Set
    End Property

    Public Property Actions() As ActionCollection
        Get
            If Me._actions Is Nothing Then
                Me._actions = DirectCast(Me.Load1toNReference("NotificationActions"), ActionCollection)
            End If

            Return Me._actions
        End Get
        Set(ByVal Value As ActionCollection)
            Me._actions = Value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _subject
        End Get
        Set(ByVal Value As String)
            Me._subject = Value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return Me._message
        End Get
        Set(ByVal Value As String)
            Me._message = Value
        End Set
    End Property

    Public Function GetSubject() As String
        Return Nothing
    End Function

    Public Sub SetSubject(ByVal subject As String)
        ' Prepends the subject in braces, so Message "Body" with subject "Hi" becomes "{Hi}Body".
        ' Each call adds another prefix, and the Subject property is left untouched.
        Me.Message = "{" & subject & "}" & Me.Message
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        ' Reading Actions and Respondents here triggers any pending load. The clone receives the
        ' same collection instances, so edits to one list show in both. NotificationID, Title and
        ' Enabled are not copied, so the clone has 0, Nothing and True for them.
        Dim cloneObj As New Notification()
        With cloneObj
            .ProjectID = Me.ProjectID
            .ProjectMembers = Me.ProjectMembers
            .AssignedUsers = Me.AssignedUsers
            .Actions = Me.Actions
            .Respondents = Me.Respondents
            .Message = Me.Message
            .Subject = Me.Subject
        End With
        Return cloneObj
    End Function

    Public Overrides Property ID() As Object
        Get
            Return Me.NotificationID
        End Get
        Set(ByVal Value As Object)
            Me.NotificationID = CInt(Value)
        End Set
    End Property
End Class
