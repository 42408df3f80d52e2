' Represents one user's membership in a project as a TT_ProjectMembers row, built on User so a
' member can be passed wherever a User is taken. The member keeps its own key, user, role and
' project IDs. The personal fields (name, email, password, rate, customer and enabled flag) are
' read and written through a User object found by UserID in the mapper registry. Setting UserID
' drops the cached User and copies that user's values into the base class, so UserID should be set
' before any forwarded property is used.
Imports Solvetix.Core.Attributes

<TableMapping("TT_ProjectMembers")> _
Public Class ProjectMember
    Inherits User

    Private _memberID As Integer
    Private _userID As Integer
    Private _roleID As Integer
    Private _projID As Integer

#Region "Properties"

    ''' <summary>
    ''' Mapped to the Security column, but the text is held by the inherited PermissionSet, so both
    ''' reading and writing go through that object's XmlText.
    ''' </summary>
    <SimpleFieldMapping("Security")> _
    Public Overrides Property PermissionXML() As String
        Get
            Return Me.PermissionSet.XmlText
        End Get
        Set(ByVal Value As String)
            Me.PermissionSet.XmlText = Value
        End Set
    End Property

    <PrimaryKeyMapping("MemberID")> _
    <DisplayName("MemberID")> _
    Public Overridable Property MemberID() As Integer
        Get
            Return _memberID
        End Get
        Set(ByVal Value As Integer)
            _memberID = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs a fresh Find on every read, with no caching; UserObj is the cached route. The UserID
    ''' setter reads it seven times, which means seven Find calls per assignment.
    ''' </summary>
    ReadOnly Property User() As User
        Get
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(UserID), User)
        End Get
    End Property

    ''' <summary>
    ''' Shadows rather than overrides the base UserID, so code holding this object through a User
    ''' reference reaches the base property instead; the setter therefore also writes MyBase.UserID
    ''' to keep both values the same.
    ''' </summary>
    <SimpleFieldMapping("UserID")> _
  <DisplayName("UserID")> _
    Public Shadows Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
            ' Clears the cache so the next UserObj read loads the newly chosen user and not the
            ' previous one.
            _user = Nothing
            MyBase.UserID = Value
            ' These MyBase writes fill the User base implementation, while this class's getters
            ' for the same properties read from UserObj instead of these copies.
            MyBase.DisplayName = Me.User.DisplayName
            MyBase.Email = Me.User.Email
            MyBase.Enabled = Me.User.Enabled
            MyBase.HourlyRate = Me.User.HourlyRate
            MyBase.Password = Me.User.Password
            MyBase.RoleID = Me.User.RoleID
            MyBase.UserName = Me.User.UserName
        End Set
    End Property


    ''' <summary>
    ''' The role held in this project, separate from the user's own role; the UserID setter sends
    ''' the user's role to MyBase.RoleID, which this override never reads.
    ''' </summary>
    <SimpleFieldMapping("RoleID")> _
    <DisplayName("RoleID")> _
    Public Overrides Property RoleID() As Integer
        Get
            Return _roleID
        End Get
        Set(ByVal Value As Integer)
            _roleID = Value
        End Set
    End Property


    <SimpleFieldMapping("ProjectID")> _
    <DisplayName("ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return _projID
        End Get
        Set(ByVal Value As Integer)
            _projID = Value
        End Set
    End Property


#End Region

#Region "Other Implementations"

    ''' <summary>
    ''' The entity key is the member ID, not the user ID; the setter converts with CType, so a value
    ''' that cannot become an Integer throws.
    ''' </summary>
    Public Overrides Property ID() As Object
        Get
            Return MemberID
        End Get
        Set(ByVal value As Object)
            _memberID = CType(value, Integer)
        End Set
    End Property

    ''' <summary>
    ''' Loaded from _userID on first read, and loaded again on the next read after UserID changes.
    ''' </summary>
    Dim _user As User
    Public ReadOnly Property UserObj() As User
        Get
            If _user Is Nothing Then
                _user = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)).Find(_userID), User)
            End If
            Return _user
        End Get
    End Property


    ''' <summary>
    ''' From here on, the setters change the User object cached by UserObj rather than fields of
    ''' this member, so the changes land on that User instance.
    ''' </summary>
    Public Overrides Property CustomerID() As Integer
        Get
            Return Me.UserObj.CustomerID
        End Get
        Set(ByVal Value As Integer)
            Me.UserObj.CustomerID = Value
        End Set
    End Property

    Public Overrides Property Email() As String
        Get
            Return Me.UserObj.Email
        End Get
        Set(ByVal Value As String)
            Me.UserObj.Email = Value
        End Set
    End Property

    Public Overrides Property Enabled() As Boolean
        Get
            Return UserObj.Enabled
        End Get
        Set(ByVal Value As Boolean)
            Me.UserObj.Enabled = Value
        End Set
    End Property

    Public Overrides Property DisplayName() As String
        Get
            Return Me.UserObj.DisplayName
        End Get
        Set(ByVal Value As String)
            Me.UserObj.DisplayName = Value
        End Set
    End Property

    Public Overrides Property UserName() As String
        Get
            Return Me.UserObj.UserName
        End Get
        Set(ByVal Value As String)
            Me.UserObj.UserName = Value
        End Set
    End Property

    Public Overrides Property Password() As String
        Get
            Return Me.UserObj.Password
        End Get
        Set(ByVal Value As String)
            Me.UserObj.Password = Value
        End Set
    End Property

    Public Overrides Property HourlyRate() As Decimal
        Get
            Return UserObj.HourlyRate
        End Get
        Set(ByVal Value As Decimal)
            Me.UserObj.HourlyRate = Value
        End Set
    End Property

#End Region

End Class
