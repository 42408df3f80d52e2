' Holds one status row from DD_Statuses: a name, a number, a completed flag and the kind of item
' it applies to, stored as the text of a StatusFields name. The number only identifies a status
' together with that kind, and Task.TaskStatus looks a status up by that pair of descriptor and
' number. Clone copies everything except StatusID, so the copy keeps the default ID of 0.
Imports Solvetix.Core.Attributes

<TableMapping("DD_Statuses")> _
Public Class Status
    Inherits Entity
    Implements ICloneable

    ''' <summary>
    ''' The member names matter for storage, since the constructors save the name as text; InitValue
    ''' has no branch in StatusType.
    ''' </summary>
    Public Enum StatusFields
        Task = 0
        Bug = 1
        Request = 2
        Project = 3
        InitValue = 4
    End Enum


    Private _statusID As Integer

    Private _name As String
    Private _number As Integer
    Private _treatAsCompleted As Boolean

    ''' <summary>
    ''' Chains through the two-argument constructor, which sets the number and kind, then adds the
    ''' name and completed flag.
    ''' </summary>
    Public Sub New(ByVal astrName As String, ByVal stType As StatusFields, ByVal aiNum As Integer, ByVal compl As Boolean)
        Me.New(aiNum, stType)
        Me._name = astrName
        Me._treatAsCompleted = compl
    End Sub

    Public Sub New(ByVal StatusNumber As Integer, ByVal statType As StatusFields)
        Me.New()
        Me._number = StatusNumber
        ' Saves the enum name, so StatusFields.Bug becomes "Bug"; StatusType maps that text back.
        StatusTypeDescriptor = DirectCast(statType, System.Enum).ToString()
    End Sub

    Public Sub New()
    End Sub


#Region "Properties"


    <DisplayName("StatusID")> _
    <PrimaryKeyMapping("ID")> _
    Public Property StatusID() As Integer
        Get
            Return _statusID
        End Get
        Set(ByVal Value As Integer)
            _statusID = Value
        End Set
    End Property


    <SimpleFieldMapping("StatusName")> _
    <DisplayName("StatusName")> _
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    <SimpleFieldMapping("Number")> _
    <DisplayName("Number")> _
    Public Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal Value As Integer)
            _number = Value
        End Set
    End Property

    <SimpleFieldMapping("TreatAsCompleted")> _
    Public Property TreatAsCompleted() As Boolean
        Get
            Return _treatAsCompleted
        End Get
        Set(ByVal Value As Boolean)
            _treatAsCompleted = Value
        End Set
    End Property


#End Region

#Region "Enums"

    Public ReadOnly Property StatusType() As StatusFields
        Get
            ' Nothing, "InitValue" and any other unmatched text fall through every Case, and the
            ' property then returns the enum default 0, which is StatusFields.Task.
            Select Case StatusTypeDescriptor
                Case "Task"
                    Return StatusFields.Task
                Case "Bug"
                    Return StatusFields.Bug
                Case "Request"
                    Return StatusFields.Request
                Case "Project"
                    Return StatusFields.Project
            End Select
        End Get
    End Property

    Private _statusTypeD As String
    <DisplayName("StatusType")> _
    <SimpleFieldMapping("StatusType")> _
    Public Property StatusTypeDescriptor() As String
        Get
            Return _statusTypeD
        End Get
        Set(ByVal Value As String)
            _statusTypeD = Value
        End Set
    End Property

#End Region

    '----------------------------------------------------------------
    '----------Inherited Common Properties This Will Have------------
    '----------------------------------------------------------------

    Public Overrides Property ID() As Object
        Get
            Return StatusID
        End Get
        Set(ByVal Value As Object)
            StatusID = CType(Value, Integer)
        End Set
    End Property

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim st As New Status
        With st
            .StatusTypeDescriptor = Me.StatusTypeDescriptor
            .Name = Me.Name
            .Number = Me.Number
            .TreatAsCompleted = Me.TreatAsCompleted
        End With

        Return st
    End Function
End Class
