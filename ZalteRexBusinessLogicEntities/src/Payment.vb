Option Explicit On 
Imports Solvetix.Core
Imports Solvetix.Core.Attributes

''' <summary>
''' Maps a payment row in TT_Payments through the mapping attributes on its properties, and exposes
''' PayID as the generic ID.
''' </summary>
<TableMapping("TT_Payments")> _
Public Class Payment
    Inherits Entity

    ''' <summary>
    ''' Unlike the other data properties, IsRemoved carries no field mapping attribute.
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

    Private _payID As Integer
    Private _expType As RelatedObjectEnum
    Private _relID As Integer
    Private _projID As Integer
    Private _expDate As DateTime
    Private _amount As Decimal
    Private _descr As String

    ''' <summary>
    ''' PayID is the primary key, and the ID override below reads and writes this same field.
    ''' </summary>
    <PrimaryKeyMapping("PayID")> _
    Public Property PayID() As Integer
        Get
            Return Me._payID
        End Get
        Set(ByVal Value As Integer)
            Me._payID = Value
        End Set
    End Property

    <SimpleFieldMapping("PayType")> _
    Public Property PaymentType() As RelatedObjectEnum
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

    <SimpleFieldMapping("PayDate")> _
         Public Property PaymentDate() As DateTime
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
            ' Encoding runs before the replacement so the inserted <br> tags stay markup;
            ' otherwise they would be escaped to &lt;br&gt;. For example, "a<b", CRLF, "c" gives
            ' "a&lt;b<br>c". Only CRLF pairs become <br>, so a lone LF stays as it is.
            Return Replace(System.Net.WebUtility.HtmlEncode(Me.Description), vbCrLf, "<br>")
        End Get

    End Property


    ''' <summary>
    ''' Setting ID passes the value through CInt, so the string "12" becomes 12 and Nothing becomes
    ''' 0. A non-numeric string throws InvalidCastException.
    ''' </summary>
    Public Overrides Property ID() As Object
        Get
            Return Me.PayID
        End Get
        Set(ByVal Value As Object)
            Me.PayID = CInt(Value)

        End Set
    End Property
End Class
