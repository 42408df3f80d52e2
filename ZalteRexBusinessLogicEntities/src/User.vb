Option Strict On
Option Explicit On 

#Region "Imports"

Imports Solvetix.Core.Attributes
Imports ZalteRex.PermissionSystem

#End Region

''' <summary>
''' Persisted through attribute mapping: TableMapping names the TT_Users table, and each property
''' carrying a SimpleFieldMapping, PrimaryKeyMapping or ForeignKeyMapping attribute names the column
''' it is read from and written to.
''' </summary>
<TableMapping("TT_Users")> _
Public Class User : Inherits Entity
    Implements IAuthenticated

#Region "Variables"

    ''' <summary>
    ''' The role constants are strings while RoleID is an Integer, so comparing them with RoleID
    ''' needs a conversion.
    ''' </summary>
    Public Const UserRoleAdministrator As String = "1"
    Public Const UserRoleProjectManager As String = "2"
    Public Const UserRoleCustomer As String = "4"
    Public Const UserRoleDeveloper As String = "5"
    Public Const UserRoleQA As String = "6"
    ''' <summary>
    ''' Viewer is compared with RoleName, the role's name, not with a role ID; a match makes
    ''' PermissionXML and PermissionSet load Role.ViewerRole.
    ''' </summary>
    Public Const Viewer As String = "Customer - Limited Access"
    ''' <summary>
    ''' DisplayName and Password start as empty strings, while UserName and Email start as Nothing
    ''' until they are set or loaded.
    ''' </summary>
    Private _displayName As String = String.Empty
    Private _password As String = String.Empty
    Private _userID As Integer
    Private _userName As String
    Private _email As String
    Private _isEnabled As Boolean
    Private _roleID As Integer
    Private _hourlyRate As Decimal
    ''' <summary>
    ''' One permission object per user, written by the PermissionXML setter and by both getters in
    ''' the Viewer case, and handed out by PermissionSet.
    ''' </summary>
    Private _perm As New PermissionSystem.PermissionSet
    Private _custId As Integer = 0

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

#End Region

#Region "DisplayName As String"

    <SimpleFieldMapping("DisplayName")> _
    <Solvetix.Core.Attributes.DisplayName("DisplayName")> _
    Public Overridable Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property

#End Region

#Region "Password As String"

    <SimpleFieldMapping("Password")> _
    Public Overridable Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal Value As String)
            _password = Value
        End Set
    End Property

#End Region

#Region "UserID As Integer"

    ''' <summary>
    ''' UserID is the primary key column; the ID override reads and writes it, so both always hold
    ''' the same value.
    ''' </summary>
    <PrimaryKeyMapping("UserID")> _
    <Solvetix.Core.Attributes.DisplayName("UserID")> _
    Public Overridable Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property

#End Region

#Region "UserName As String"

    <SimpleFieldMapping("UserName")> _
    Public Overridable Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property

#End Region

#Region "Email As String"

    <SimpleFieldMapping("Email")> _
    Public Overridable Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property

#End Region

#Region "Enabled As Boolean"

    <SimpleFieldMapping("Enabled")> _
    Public Overridable Property Enabled() As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal Value As Boolean)
            _isEnabled = Value
        End Set
    End Property

#End Region

#Region "RoleID As Integer"

    ''' <summary>
    ''' RoleID is a foreign key to TT_Roles.RoleID; Role and RoleName resolve it on each read, and
    ''' the permission getters skip the Viewer check when it is 0.
    ''' </summary>
    <ForeignKeyMapping("RoleID", "TT_Roles", "RoleID")> _
    Public Overridable Property RoleID() As Integer
        Get
            Return _roleID
        End Get
        Set(ByVal Value As Integer)
            _roleID = Value
        End Set
    End Property

#End Region

#Region "HourlyRate As Decimal"

    <SimpleFieldMapping("HourlyRate")> _
    Public Overridable Property HourlyRate() As Decimal
        Get
            Return _hourlyRate
        End Get
        Set(ByVal Value As Decimal)
            _hourlyRate = Value
        End Set
    End Property

#End Region

#Region "ID As Object"

    Public Overloads Overrides Property ID() As Object
        Get
            Return UserID
        End Get
        Set(ByVal Value As Object)
            ' CInt converts the incoming Object, so Nothing becomes 0, a numeric string such as
            ' "42" becomes 42, and a value that cannot convert throws InvalidCastException.
            UserID = CInt(Value)
        End Set
    End Property

#End Region

#Region "Permission Set"

    ''' <summary>
    ''' Names of the rights in the permission XML (Role.ViewerRole lists them); demands read them
    ''' through PermissionSet.GetPermission.
    ''' </summary>
    Public Const PermViewAllProjects As String = "ViewAllProjects"
    Public Const PermViewOwnProjects As String = "ViewOwnProjects"
    Public Const PermViewAllTasks As String = "ViewAllTasks"
    Public Const PermViewAllBugs As String = "ViewAllBugs"
    Public Const PermViewAllRequests As String = "ViewAllRequests"
    Public Const PermViewAllTimeEntries As String = "ViewAllTimeEntries"
    Public Const PermViewOwnTasks As String = "ViewOwnTasks"
    Public Const PermViewOwnBugs As String = "ViewOwnBugs"
    Public Const PermViewOwnRequests As String = "ViewOwnRequests"
    Public Const PermViewOwnTimeEntries As String = "ViewOwnTimeEntries"
    Public Const PermEditAllProjects As String = "EditAllProjects"
    Public Const PermEditAllTasks As String = "EditAllTasks"
    Public Const PermEditAllBugs As String = "EditAllBugs"
    Public Const PermEditAllRequests As String = "EditAllRequests"
    Public Const PermEditOwnProjects As String = "EditOwnProjects"
    Public Const PermEditOwnTasks As String = "EditOwnTasks"
    Public Const PermEditOwnBugs As String = "EditOwnBugs"
    Public Const PermEditOwnRequests As String = "EditOwnRequests"
    Public Const PermDeleteAllProjects As String = "DeleteAllProjects"
    Public Const PermDeleteAllTasks As String = "DeleteAllTasks"
    Public Const PermDeleteAllBugs As String = "DeleteAllBugs"
    Public Const PermDeleteAllRequests As String = "DeleteAllRequests"
    Public Const PermDeleteOwnProjects As String = "DeleteOwnProjects"
    Public Const PermDeleteOwnTasks As String = "DeleteOwnTasks"
    Public Const PermDeleteOwnBugs As String = "DeleteOwnBugs"
    Public Const PermDeleteOwnRequests As String = "DeleteOwnRequests"
    Public Const PermAddProjects As String = "AddProjects"
    Public Const PermAddTasks As String = "AddTasks"
    Public Const PermAddBugs As String = "AddBugs"
    Public Const PermAddRequests As String = "AddRequests"
    Public Const PermAddTimeEntries As String = "AddTimeEntries"
    Public Const PermShowCustomerReport As String = "ShowCustomerReport"
    Public Const PermShowSummaryReport As String = "ShowSummaryReport"
    Public Const PermShowBugReport As String = "ShowBugReport"
    Public Const PermShowRequestReport As String = "ShowRequestReport"
    Public Const PermShowResourceReport As String = "ShowResourceReport"
    Public Const PermShowProjectReport As String = "ShowProjectReport"
    Public Const PermAssign As String = "Assign"
    Public Const PermManageUsers As String = "ManageUsers"

    ''' <summary>
    ''' Maps the Security column. The setter stores the XML as given, and the getter returns it
    ''' unless the user's role is named Viewer.
    ''' </summary>
    <SimpleFieldMapping("Security")> _
    Public Overridable Property PermissionXML() As String
        Get
            ' For a Viewer-role user each read overwrites the stored XML with Role.ViewerRole, so
            ' a value set or loaded for such a user never comes back out. AndAlso skips the role
            ' lookup entirely when RoleID is 0.
            If RoleID <> 0 AndAlso RoleName = _
                Viewer Then
                _perm.XmlText = Role.ViewerRole
            End If
            Return _perm.XmlText
        End Get
        Set(ByVal Value As String)
            _perm.XmlText = Value
        End Set
    End Property

    ''' <summary>
    ''' Applies the same Viewer override as PermissionXML before returning _perm, so callers reading
    ''' permissions through IAuthenticated see the viewer rights even if PermissionXML was never
    ''' read.
    ''' </summary>
    Public ReadOnly Property PermissionSet() As PermissionSystem.PermissionSet Implements PermissionSystem.IAuthenticated.PermissionSet
        Get
            If RoleID <> 0 AndAlso RoleName = _
                Viewer Then
                _perm.XmlText = Role.ViewerRole
            End If
            Return _perm
        End Get
    End Property

#End Region

#Region "Properties"

    <Solvetix.Core.Attributes.DisplayName("Ignore")> _
    Public ReadOnly Property Role() As Role
        Get
            ' Each read asks the registered Role mapper to Find by RoleID and casts the result;
            ' nothing is cached here, so RoleName and the permission getters repeat the lookup
            ' every time.
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Role)).Find(RoleID), Role)
        End Get
    End Property

    <Solvetix.Core.Attributes.DisplayName("RoleName")> _
    Public ReadOnly Property RoleName() As String
        Get
            ' RoleName goes through Role, so it costs one mapper lookup per read.
            Return Me.Role.Name
        End Get
    End Property

    <Solvetix.Core.Attributes.DisplayName("Ignore")> _
    Public ReadOnly Property UserOptions() As UserOptions
        Get
            ' The options are fetched by invoking the mapper method named GetOptionsForUser with
            ' UserID; the name is a string, so renaming that mapper method breaks this only at run
            ' time.
            Dim UserOptionsMapper As Solvetix.Core.Mapping.MapperBase = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(UserOptions)), Solvetix.Core.Mapping.MapperBase)
            Return CType(Me.InvokeMapperMember(UserOptionsMapper, "GetOptionsForUser", _
                New Object() {Me.UserID}), UserOptions)
        End Get
    End Property

    Public ReadOnly Property HasTimeEntry() As Boolean
        Get
            ' HasTimeEntry invokes the User mapper's HasTimeEntry member by name with UserID and
            ' converts the answer with CBool, which throws if the result cannot be read as a
            ' Boolean.
            Dim userMapper As Solvetix.Core.Mapping.MapperBase = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)), Solvetix.Core.Mapping.MapperBase)
            Dim res As Boolean = CBool(Me.InvokeMapperMember(userMapper, "HasTimeEntry", _
                New Object() {Me.UserID}))
            Return res
        End Get
    End Property

    Public ReadOnly Property HasTasksAssigned() As Boolean
        Get
            Dim userMapper As Solvetix.Core.Mapping.MapperBase = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User)), Solvetix.Core.Mapping.MapperBase)
            ' Here the invoked mapper member is named HasTask, not HasTasksAssigned, so the string
            ' must follow that mapper's method name.
            Dim res As Boolean = CBool(Me.InvokeMapperMember(userMapper, "HasTask", _
                New Object() {Me.UserID}))
            Return res
        End Get
    End Property

#End Region

#Region "Customer Id"
    ''' <summary>
    ''' CustomerID maps the CustomerID column and starts at 0 before a value is set or loaded.
    ''' </summary>
    <SimpleFieldMapping("CustomerID")> _
    Public Overridable Property CustomerID() As Integer
        Get
            Return _custId
        End Get
        Set(ByVal Value As Integer)
            _custId = Value
        End Set
    End Property
#End Region

End Class
