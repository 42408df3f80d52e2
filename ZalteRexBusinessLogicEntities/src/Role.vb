' Describes a role from TT_Roles with a name, description, hourly rate and a permission set kept
' as XML in the Security column. The role named "Customer - Limited Access" does not use its
' stored XML. For that role, PermissionXML and PermissionSet substitute a fixed document that
' ViewerRole builds once and that every Role shares. SetElement produces each right element of
' that document.
Imports Solvetix.Core.Attributes
Imports Solvetix.Core

<TableMapping("TT_Roles")> _
Public Class Role
    Inherits Entity
    Public Const BuiltinRoleNumber As Integer = 8

#Region "Properties"

    Private _roleID As Integer
    <PrimaryKeyMapping("RoleID")> _
    <DisplayName("RoleID")> _
    Public Property RoleID() As Integer
        Get
            Return _roleID
        End Get
        Set(ByVal Value As Integer)
            _roleID = Value
        End Set
    End Property

    Private _description As String
    <SimpleFieldMapping("Description")> _
    <DisplayName("Description")> _
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    Private _name As String
    <SimpleFieldMapping("Name")> _
    <DisplayName("Name")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    ''' <summary>
    ''' Created together with the role and never reassigned, so PermissionSet never returns Nothing;
    ''' PermissionXML reads and writes its XmlText.
    ''' </summary>
    Private _perm As New PermissionSystem.PermissionSet

    <SimpleFieldMapping("Security")> _
    Public Overridable Property PermissionXML() As String
        Get
            ' For the limited-access name the stored XML is ignored on read, although the setter
            ' below still writes into _perm, so a value saved for that role never comes back from
            ' this getter.
            If Name = "Customer - Limited Access" Then
                Return Me.ViewerRole
            Else
                Return _perm.XmlText
            End If
        End Get
        Set(ByVal Value As String)
            _perm.XmlText = Value
        End Set
    End Property

    ReadOnly Property PermissionSet() As PermissionSystem.PermissionSet
        Get
            ' For the limited-access role this overwrites the XML on each read, so any XML set
            ' earlier on _perm is replaced before the object is returned.
            If Name = "Customer - Limited Access" Then
                _perm.XmlText = Me.ViewerRole
            End If
            Return _perm
        End Get
    End Property

    Private _hourlyRate As Decimal
    <SimpleFieldMapping("HourlyRate")> _
    Public Property HourlyRate() As Decimal
        Get
            Return _hourlyRate
        End Get
        Set(ByVal Value As Decimal)
            _hourlyRate = Value
        End Set
    End Property
#End Region

    '----------------------------------------------------------------
    '----------Inherited Common Properties This Will Have------------
    '----------------------------------------------------------------

    Public Overrides Property ID() As Object
        Get
            Return RoleID
        End Get
        Set(ByVal Value As Object)
            RoleID = CType(Value, Integer)
        End Set
    End Property

#Region " Role Sample Level Information (private area) "

    ''' <summary>
    ''' Shared by all Role instances and filled on first use; Nothing means the document has not
    ''' been built yet.
    ''' </summary>
    Private Shared _ViewerRole As String
    Private Shared ReadOnly _viewerRoleLock As New Object

    Public Shared ReadOnly Property ViewerRole() As String
        Get
            ' The string is built by repeated appends to the shared field, so the lock stops a
            ' second thread from seeing or extending a half-built value, and the Nothing check
            ' inside the lock lets only the first caller build it.
            SyncLock _viewerRoleLock
            If (_ViewerRole Is Nothing) Then
                ' Get information for viewer role with limited access
                _ViewerRole = "<security>"

                ' 37 rights follow in fixed order: six are on (ViewOwnProjects, ViewOwnBugs,
                ' ViewOwnRequests, AddBugs, AddRequests, ShowCustomerReport) and the rest are off.
                _ViewerRole &= SetElement("ViewOwnProjects", True)
                _ViewerRole &= SetElement("ViewAllTasks", False)
                _ViewerRole &= SetElement("ViewAllBugs", False)
                _ViewerRole &= SetElement("ViewAllRequests", False)
                _ViewerRole &= SetElement("ViewAllTimeEntries", False)
                _ViewerRole &= SetElement("ViewOwnTasks", False)
                _ViewerRole &= SetElement("ViewOwnBugs", True)
                _ViewerRole &= SetElement("ViewOwnRequests", True)
                _ViewerRole &= SetElement("ViewOwnTimeEntries", False)
                _ViewerRole &= SetElement("EditAllProjects", False)
                _ViewerRole &= SetElement("EditAllTasks", False)
                _ViewerRole &= SetElement("EditAllBugs", False)
                _ViewerRole &= SetElement("EditAllRequests", False)
                _ViewerRole &= SetElement("EditOwnProjects", False)
                _ViewerRole &= SetElement("EditOwnTasks", False)
                _ViewerRole &= SetElement("EditOwnBugs", False)
                _ViewerRole &= SetElement("EditOwnRequests", False)
                _ViewerRole &= SetElement("DeleteAllProjects", False)
                _ViewerRole &= SetElement("DeleteAllTasks", False)
                _ViewerRole &= SetElement("DeleteAllBugs", False)
                _ViewerRole &= SetElement("DeleteAllRequests", False)
                _ViewerRole &= SetElement("DeleteOwnProjects", False)
                _ViewerRole &= SetElement("DeleteOwnTasks", False)
                _ViewerRole &= SetElement("DeleteOwnBugs", False)
                _ViewerRole &= SetElement("DeleteOwnRequests", False)
                _ViewerRole &= SetElement("AddProjects", False)
                _ViewerRole &= SetElement("AddTasks", False)
                _ViewerRole &= SetElement("AddBugs", True)
                _ViewerRole &= SetElement("AddRequests", True)
                _ViewerRole &= SetElement("AddTimeEntries", False)
                _ViewerRole &= SetElement("ShowCustomerReport", True)
                _ViewerRole &= SetElement("ShowSummaryReport", False)
                _ViewerRole &= SetElement("ShowBugReport", False)
                _ViewerRole &= SetElement("ShowRequestReport", False)
                _ViewerRole &= SetElement("ShowResourceReport", False)
                _ViewerRole &= SetElement("ShowProjectReport", False)
                _ViewerRole &= SetElement("Assign", False)

                ' Closing the root last turns the appended pieces into one document: the security
                ' element wrapping all the rights.
                _ViewerRole &= "</security>"
            End If
            End SyncLock
            Return _ViewerRole
        End Get
    End Property

    ''' <summary>
    ''' Builds one right element; for example, SetElement("AddBugs", True) gives &lt;right
    ''' name='AddBugs' value= 'on'/&gt;. The name is inserted without escaping, so it must not
    ''' contain a single quote, &lt; or &amp;.
    ''' </summary>
    Private Shared Function SetElement(ByVal _param As String, ByVal _value As Boolean) As String
        If (_value) Then
            Return "<right name='" & _param & "' value= 'on'/>"
        Else
            Return "<right name='" & _param & "' value= 'off'/>"
        End If
    End Function

#End Region

End Class
