''' <summary>
''' CustomReportTemplate copies these three properties into a HyperLinkColumn's
''' DataNavigateUrlField, DataNavigateUrlFormatString and DataTextField.
''' </summary>
Public Class HyperLinkColumnDescription
    Inherits RDSFieldDescription

    ''' <summary>
    ''' Passes every argument unchanged to the RDSFieldDescription constructor, so the optional
    ''' defaults apply to the base members; the three hyperlink properties below are not set here
    ''' and stay Nothing until assigned.
    ''' </summary>
    Sub New(ByVal fieldName As String, ByVal displayName As String, Optional ByVal defaultAggregation As AggregationTypeEnum = AggregationTypeEnum.None, Optional ByVal fieldType As FieldTypeEnum = FieldTypeEnum.Data, Optional ByVal aggResField As RDSFieldDescription = Nothing, Optional ByVal width As Double = 0, Optional ByVal defValue As String = "")
        MyBase.New(fieldName, displayName, defaultAggregation, fieldType, aggResField, width, defValue)
    End Sub

    ''' <summary>
    ''' Backing store for NavigateURLField, which holds a data field name.
    ''' </summary>
    Private _idField As String
    ''' <summary>
    ''' Name of the data field whose value is substituted into NavigateURLFormat.
    ''' </summary>
    Public Property NavigateURLField() As String
        Get
            Return _idField
        End Get
        Set(ByVal Value As String)
            _idField = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for NavigateURLFormat; the setter stores any string as given, with no
    ''' checking.
    ''' </summary>
    Private _navURLFmt As String
    Public Property NavigateURLFormat() As String
        Get
            Return _navURLFmt
        End Get
        Set(ByVal Value As String)
            _navURLFmt = Value
        End Set
    End Property

    ''' <summary>
    ''' Backing store for TextField; it stays Nothing until a value is assigned.
    ''' </summary>
    Private _textField As String
    Public Property TextField() As String
        Get
            Return _textField
        End Get
        Set(ByVal Value As String)
            _textField = Value
        End Set
    End Property
End Class
