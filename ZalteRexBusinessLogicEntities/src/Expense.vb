' Holds one expense record for the Solvetix mapping layer. The TableMapping attribute ties the
' class to TT_Expenses, each field-mapping attribute ties a property to a column, and ExpID is the
' primary key. The Entity base reaches that key through the overridden ID property.
' HTMLDescription builds a display form of Description on each read and stores nothing.
Option Explicit On 
Imports Solvetix.Core
Imports Solvetix.Core.Attributes

<TableMapping("TT_Expenses")> _
Public Class Expense
    Inherits Entity
    ''' <summary>
    ''' Unlike the column-backed properties below, this flag has no mapping attribute, and it starts
    ''' as False on every new instance.
    ''' </summary>
    Private _isRemoved As Boolean = False

    Public Property IsRemoved() As Boolean
        Get
            Return _isRemoved
        End Get
        Set(ByVal Value As Boolean)
            _isRemoved = Value
        End Set
    End Property

    Private _expID As Integer
    Private _expType As RelatedObjectEnum
    Private _relID As Integer
    Private _projID As Integer
    Private _expDate As DateTime
    Private _amount As Decimal
    Private _descr As String


    <PrimaryKeyMapping("ExpID")> _
    Public Property ExpID() As Integer
        Get
            Return Me._expID
        End Get
        Set(ByVal Value As Integer)
            Me._expID = Value
        End Set
    End Property

    <SimpleFieldMapping("ExpType")> _
    Public Property ExpenseType() As RelatedObjectEnum
        Get
            Return Me._expType
        End Get
        Set(ByVal Value As RelatedObjectEnum)
            Me._expType = Value
        End Set
    End Property

    <SimpleFieldMapping("RelID")> _
    Public Property RelID() As Integer
        Get
            Return Me._relID
        End Get
        Set(ByVal Value As Integer)
            Me._relID = Value
        End Set
    End Property


    <SimpleFieldMapping("ProjectID")> _
    Public Property ProjectID() As Integer
        Get
            Return Me._projID
        End Get
        Set(ByVal Value As Integer)
            Me._projID = Value
        End Set
    End Property

    <SimpleFieldMapping("ExpDate")> _
    Public Property ExpenseDate() As DateTime
        Get
            Return Me._expDate
        End Get
        Set(ByVal Value As DateTime)
            Me._expDate = Value
        End Set
    End Property

    <SimpleFieldMapping("Amount")> _
          Public Property Amount() As Decimal
        Get
            Return Me._amount
        End Get
        Set(ByVal Value As Decimal)
            Me._amount = Value
        End Set
    End Property

    <SimpleFieldMapping("Description")> _
    Public Property Description() As String
        Get
            Return Me._descr
        End Get
        Set(ByVal Value As String)
            Me._descr = Value
        End Set
    End Property

    Public ReadOnly Property HTMLDescription() As String
        Get
            ' Encoding runs before the line-break swap so the inserted <br> tags are not escaped
            ' themselves. For example, "a<b" followed by CR LF and "c" becomes "a&lt;b<br>c". Only
            ' CR LF pairs become breaks, and a lone LF is left in place.
            Return Replace(System.Net.WebUtility.HtmlEncode(Me.Description), vbCrLf, "<br>")
        End Get

    End Property

    Public Overrides Property ID() As Object
        Get
            Return Me.ExpID
        End Get
        Set(ByVal Value As Object)
            ' CInt converts whatever value the base supplies, so 12 and "12" both set ExpID to 12,
            ' and a non-numeric value throws InvalidCastException.
            Me.ExpID = CInt(Value)
        End Set
    End Property
End Class
