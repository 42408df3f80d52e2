Imports Solvetix.Core.Attributes

''' <summary>
''' One log record of an action (add, update or delete) done by a user on an object. The object is
''' named only by ObjectType plus ObjectID, and the record also carries a description, a custom
''' action code, an owner and a date.
''' </summary>
<TableMapping("TT_Workflow")> _
Public Class WorkflowEntry : Inherits Entity

    ''' <summary>
    ''' Values trace to Project 1, Bug 2 (equal to EntityEnum.Task), Task 3, Request 4, Attachment 5
    ''' and BoardMessage 6. Task here is therefore 3, not the 2 of EntityEnum.Task.
    ''' </summary>
    Enum ObjectTypeEnum
        Project = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Project
        Bug = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Task
        Task = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Task + 1
        Request = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Task + 2
        Attachment = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Task + 3
        BoardMessage = ZalteRex.BusinessLogic.Entities.Entity.EntityEnum.Task + 4
    End Enum

    ''' <summary>
    ''' Add, Update and Delete are 1, 2 and 3; no member is 0, so a new entry's Action starts at a
    ''' value with no name.
    ''' </summary>
    Enum ActionEnum
        Add = 1
        Update = 2
        Delete = 3
    End Enum

    Private _wflID As Integer
    Private _objID As Integer
    Private _userID As Integer
    ''' <summary>
    ''' Kept as Integer rather than DefaultCustomActionEnum, so codes outside 0 to 3 fit as well.
    ''' </summary>
    Private _customAction As Integer
    Private _objType As ObjectTypeEnum
    Private _action As ActionEnum
    Private _description As String
    Private _obj As Entity
    Private _entryDate As Date
    Private _ownerID As Integer

    ''' <summary>
    ''' Named codes 0 to 3 for the CustomAction property; NoAction is 0, which is also the default
    ''' of a new entry.
    ''' </summary>
    Enum DefaultCustomActionEnum
        NoAction = 0
        Assign = 1
        AutoAssign = 2
        SetToCompleted = 3
    End Enum

    Public Sub New()
    End Sub

    <Solvetix.Core.Attributes.SimpleFieldMapping("OwnerID")> _
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal Value As Integer)
            _ownerID = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("EntryDate")> _
    Public Property EntryDate() As Date
        Get
            Return _entryDate
        End Get
        Set(ByVal Value As Date)
            _entryDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Always Nothing; the only link to the logged object is the pair ObjectType and ObjectID.
    ''' </summary>
    Public ReadOnly Property [Object]() As Entity
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' WflID is the primary key, and ID reads and writes it.
    ''' </summary>
    <Solvetix.Core.Attributes.PrimaryKeyMapping("WflID")> _
    Public Property WorkflowID() As Integer
        Get
            Return _wflID
        End Get
        Set(ByVal Value As Integer)
            _wflID = Value
        End Set
    End Property


    <Solvetix.Core.Attributes.SimpleFieldMapping("ObjectID")> _
    Public Property ObjectID() As Integer
        Get
            Return _objID
        End Get
        Set(ByVal Value As Integer)
            _objID = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("UserID")> _
    Public Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("CustomAction")> _
    Public Property CustomAction() As Integer
        Get
            Return _customAction
        End Get
        Set(ByVal Value As Integer)
            _customAction = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("ObjectType")> _
    Public Property ObjectType() As ObjectTypeEnum
        Get
            Return _objType
        End Get
        Set(ByVal Value As ObjectTypeEnum)
            _objType = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("Action")> _
    Public Property Action() As ActionEnum
        Get
            Return _action
        End Get
        Set(ByVal Value As ActionEnum)
            _action = Value
        End Set
    End Property

    <Solvetix.Core.Attributes.SimpleFieldMapping("Description")> _
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    ''' ID returns WorkflowID boxed as an Object; FindByID compares entries on it.
    ''' </summary>
    Public Overrides Property ID() As Object
        Get
            Return WorkflowID
        End Get
        Set(ByVal Value As Object)
            ' The Object value is converted implicitly to Integer; a non-numeric value throws
            ' InvalidCastException.
            WorkflowID = Value
        End Set
    End Property

End Class
