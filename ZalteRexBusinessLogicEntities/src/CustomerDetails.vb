' Maps a TT_CustomerDetails row to a customer record and links it to the users who belong to it.
' The class attribute ties the reference name "userList" to a stored procedure and to getCustID,
' which supplies the query argument. Users loads that reference. CanRemove walks those users and
' asks the User mapper whether any of them is still referenced by other records. ID and CustomerID
' share one integer key, which is the primary key column.
Imports Solvetix.Core
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping


<TableMapping("TT_CustomerDetails")> _
<DataCommandReference(GetType(User), "userList", "ZalteRex.DataFacade.MySQLStorage.sp_GetCustomerUsers,ZalteRex.DataFacade", "getCustID")> _
Public Class CustomerDetails
	Inherits Entity

    Private _custDetID As Integer
    Private _status As Boolean
    Private _companyName As String
    Private _addr1 As String
    Private _addr2 As String
    Private _city As String
    Private _country As String
    Private _zip As String
    Private _state As String
    Private _phone1 As String
    Private _phone2 As String
    Private _fax As String
    Private _hourlyRate As Decimal
    Private _notes As String


    ''' <summary>
    ''' ID forwards to this property, so generic entity code and the mapper read the same value from
    ''' either one.
    ''' </summary>
    <PrimaryKeyMapping("CustomerID")> Public Property CustomerID() As Integer
        Get
            Return Me._custDetID
        End Get
        Set(ByVal Value As Integer)
            Me._custDetID = Value
        End Set
    End Property

    <SimpleFieldMapping("Status")> Public Property Status() As Boolean
        Get
            Return Me._status
        End Get
        Set(ByVal Value As Boolean)
            Me._status = Value
        End Set
    End Property

    <SimpleFieldMapping("CompanyName")> Public Overloads Property CompanyName() As String
        Get
            Return Me._companyName
        End Get
        Set(ByVal Value As String)
            Me._companyName = Value
        End Set
    End Property

    <SimpleFieldMapping("Address1")> Public Overloads Property Address1() As String
        Get
            Return Me._addr1
        End Get
        Set(ByVal Value As String)
            Me._addr1 = Value
        End Set
    End Property

    <SimpleFieldMapping("Address2")> Public Overloads Property Address2() As String
        Get
            Return Me._addr2
        End Get
        Set(ByVal Value As String)
            Me._addr2 = Value
        End Set
    End Property

    <SimpleFieldMapping("City")> Public Overloads Property City() As String
        Get
            Return Me._city
        End Get
        Set(ByVal Value As String)
            Me._city = Value
        End Set
    End Property

    <SimpleFieldMapping("Country")> Public Overloads Property Country() As String
        Get
            Return Me._country
        End Get
        Set(ByVal Value As String)
            Me._country = Value
        End Set
    End Property

    <SimpleFieldMapping("ZIP")> Public Overloads Property ZIP() As String
        Get
            Return Me._zip
        End Get
        Set(ByVal Value As String)
            Me._zip = Value
        End Set
    End Property

    <SimpleFieldMapping("State")> Public Overloads Property State() As String
        Get
            Return Me._state
        End Get
        Set(ByVal Value As String)
            Me._state = Value
        End Set
    End Property

    <SimpleFieldMapping("Phone1")> Public Overloads Property Phone1() As String
        Get
            Return Me._phone1
        End Get
        Set(ByVal Value As String)
            Me._phone1 = Value
        End Set
    End Property

    <SimpleFieldMapping("Phone2")> Public Overloads Property Phone2() As String
        Get
            Return Me._phone2
        End Get
        Set(ByVal Value As String)
            Me._phone2 = Value
        End Set
    End Property

    <SimpleFieldMapping("Fax")> Public Overloads Property Fax() As String
        Get
            Return Me._fax
        End Get
        Set(ByVal Value As String)
            Me._fax = Value
        End Set
    End Property

    <SimpleFieldMapping("HourlyRate")> Public Overloads Property HourlyRate() As Decimal
        Get
            Return Me._hourlyRate
        End Get
        Set(ByVal Value As Decimal)
            Me._hourlyRate = Value
        End Set
    End Property

    <SimpleFieldMapping("Notes")> Public Overloads Property Notes() As String
        Get
            Return Me._notes
        End Get
        Set(ByVal Value As String)
            Me._notes = Value
        End Set
    End Property

    Public Overrides Property ID() As Object
        Get
            Return Me.CustomerID
        End Get
        Set(ByVal Value As Object)
            ' Value arrives as Object and is converted to Integer on assignment, so a value that
            ' cannot convert throws here rather than being stored.
            Me.CustomerID = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept private but still needed, because the DataCommandReference attribute names it. It
    ''' returns a one-element array holding CustomerID, for example {42} for customer 42.
    ''' </summary>
    Private Function getCustID() As Object()
        Dim arr(0) As Object

        arr(0) = Me.CustomerID

        Return arr
    End Function

    Public ReadOnly Property Users() As UserCollection
        Get
            ' Load1toNReference resolves "userList" through the class attribute. The result is
            ' cast to UserCollection, so that reference must produce a collection of that type.
            Return CType(Me.Load1toNReference("userList"), UserCollection)
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when all five User-mapper checks (HasProject, HasBug, HasTask,
    ''' HasBugOpenCloseBy and HasTimeEntry) return False for every user. A customer with no users
    ''' skips the loop and is reported as removable.
    ''' </summary>
    Public ReadOnly Property CanRemove() As Boolean
        Get
            Dim i As Boolean
            Dim objUser As User

            For Each objUser In Me.Users
                ' The checks run in this order, and the first True ends the property with False,
                ' so later checks and later users are skipped. Each call looks up the User mapper
                ' again through MapperRegistry and passes only the user's UserID.
                i = CType(Me.InvokeMapperMember(MapperRegistry.GetMapper(GetType(User)), "HasProject", New Object() {objUser.UserID}), Boolean)
                If i = True Then Return False
                i = CType(Me.InvokeMapperMember(MapperRegistry.GetMapper(GetType(User)), "HasBug", New Object() {objUser.UserID}), Boolean)
                If i = True Then Return False
                i = CType(Me.InvokeMapperMember(MapperRegistry.GetMapper(GetType(User)), "HasTask", New Object() {objUser.UserID}), Boolean)
                If i = True Then Return False
                i = CType(Me.InvokeMapperMember(MapperRegistry.GetMapper(GetType(User)), "HasBugOpenCloseBy", New Object() {objUser.UserID}), Boolean)
                If i = True Then Return False
                i = CType(Me.InvokeMapperMember(MapperRegistry.GetMapper(GetType(User)), "HasTimeEntry", New Object() {objUser.UserID}), Boolean)
                If i = True Then Return False
            Next

            Return True
        End Get
    End Property
End Class
