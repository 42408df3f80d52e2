' Maps a priority row of DD_Priorities, keyed by its ID column, to a number and a display name.
' The generic ID property converts to and from PriorityID.
Imports Solvetix.Core
Imports Solvetix.Core.Attributes
<TableMapping("DD_Priorities")> _
Public Class Priority
    Inherits Entity
    Private _priorityID As Integer
    Private _number As Integer
    ''' <summary>
    ''' Starts as an empty string, so Name is not Nothing unless a caller sets it to Nothing.
    ''' </summary>
    Private _name As String = String.Empty


    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fills only the number and the name; PriorityID stays 0 until the key is assigned.
    ''' </summary>
    Public Sub New(ByVal priorityNumber As Integer, ByVal priorityName As String)
        Me._number = priorityNumber
        Me._name = priorityName
    End Sub

    <PrimaryKeyMapping("ID"), DisplayName("PriorityID")> _
         Public Property PriorityID() As Integer
        Get
            Return Me._priorityID
        End Get
        Set(ByVal Value As Integer)
            Me._priorityID = Value
        End Set
    End Property

    <DisplayName("Number"), SimpleFieldMapping("Number")> _
    Public Property Number() As Integer
        Get
            Return Me._number
        End Get
        Set(ByVal Value As Integer)
            Me._number = Value
        End Set
    End Property

    <DisplayName("Name"), SimpleFieldMapping("Name")> _
         Public Property Name() As String
        Get
            Return Me._name
        End Get
        Set(ByVal Value As String)
            Me._name = Value
        End Set
    End Property

    Public Overrides Property ID() As Object
        Get
            Return Me.PriorityID

        End Get
        Set(ByVal Value As Object)
            Me.PriorityID = CInt(Value)

        End Set
    End Property

End Class
