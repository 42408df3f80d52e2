Imports Solvetix.Core.Attributes

''' <summary>
''' Per-user settings row in TT_UserOps, keyed by OptionID. The owning user is held in UserID,
''' mapped as a plain field rather than through a foreign-key mapping.
''' </summary>
<TableMapping("TT_UserOps")> _
Public Class UserOptions : Inherits Entity

    Private _opsID As Integer
    Private isShowCP As Boolean
    Private isTTips As Boolean
    Private _userID As Integer
    Private _showCmplTasks As Boolean
    Private _showWflHistory As Boolean
    Private _lang As String

    Public Sub New()
    End Sub

    <PrimaryKeyMapping("OptionID")> _
    Public Property OptionID() As Integer
        Get
            Return _opsID
        End Get
        Set(ByVal Value As Integer)
            _opsID = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name ShowCompletedPjs differs from its column name ShowCompletePjs.
    ''' </summary>
    <SimpleFieldMapping("ShowCompletePjs")> _
    Public Property ShowCompletedPjs() As Boolean
        Get
            Return isShowCP
        End Get
        Set(ByVal Value As Boolean)
            isShowCP = Value
        End Set
    End Property

    <SimpleFieldMapping("Tooltips")> _
    Public Property Tooltips() As Boolean
        Get
            Return isTTips
        End Get
        Set(ByVal Value As Boolean)
            isTTips = Value
        End Set
    End Property

    <SimpleFieldMapping("UserID")> _
    Public Property UserID() As Integer
        Get
            Return _userID
        End Get
        Set(ByVal Value As Integer)
            _userID = Value
        End Set
    End Property

    <SimpleFieldMapping("ShowCompletedTasks")> _
    Public Property ShowCompletedTasks() As Boolean
        Get
            Return _showCmplTasks
        End Get
        Set(ByVal Value As Boolean)
            _showCmplTasks = Value
        End Set
    End Property

    <SimpleFieldMapping("ShowWflHistory")> _
    Public Property ShowWflHistory() As Boolean
        Get
            Return _showWflHistory
        End Get
        Set(ByVal Value As Boolean)
            _showWflHistory = Value
        End Set
    End Property

    ''' <summary>
    ''' Language is the only property here without a mapping attribute.
    ''' </summary>
    Public Property Language() As String
        Get
            Return _lang
        End Get
        Set(ByVal Value As String)
            _lang = Value
        End Set
    End Property

    ''' <summary>
    ''' ID exposes OptionID, so collections and lookups work by OptionID.
    ''' </summary>
    Public Overrides Property ID() As Object
        Get
            Return Me.OptionID
        End Get
        Set(ByVal Value As Object)
            ' The Object value is converted implicitly to Integer; a non-numeric value throws
            ' InvalidCastException.
            Me.OptionID = Value
        End Set
    End Property
End Class
