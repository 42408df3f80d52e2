Imports Solvetix.Core.Attributes

Namespace Entities

    ''' <summary>
    ''' A column a data source returns (RG_DatasourceField).
    ''' </summary>
    <TableMapping("RG_DatasourceField")> _
    Public Class DatasourceField
        Inherits Entity

        ''' <summary>
        ''' Primary key; ID boxes it on read and converts back with CInt on write.
        ''' </summary>
        Private _datasourceFieldID As Integer
        ''' <summary>
        ''' Key of the owning data source. Datasource.Fields loads the rows whose DatasourceID
        ''' matches, through the DatasourceFields reference declared on Datasource.
        ''' </summary>
        Private _datasourceID As Integer
        ''' <summary>
        ''' Name of the result column. The TemplateField constructor copies it, and the copy is what
        ''' FieldFilterCondition looks up in a DataRow's columns.
        ''' </summary>
        Private _fieldName As String
        Private _displayName As String
        ''' <summary>
        ''' Left unset, this is 0, which is DataTypeEnum.Boolean. A new field therefore reads as
        ''' Boolean until a type is assigned.
        ''' </summary>
        Private _datatype As DataTypeEnum
        ''' <summary>
        ''' Copied into each TemplateField built from this field; after that copy, changing one
        ''' Width does not change the other.
        ''' </summary>
        Private _width As Integer
        Private _dataFormat As String
        ''' <summary>
        ''' AggregationTypeEnum declares only None (0), so the default is None, and any other stored
        ''' number has no named member.
        ''' </summary>
        Private _aggregation As AggregationTypeEnum

        <PrimaryKeyMapping("DatasourceFieldID"), DisplayName("DatasourceFieldID")> _
        Public Property DatasourceFieldID() As Integer
            Get
                Return _datasourceFieldID
            End Get
            Set(ByVal Value As Integer)
                _datasourceFieldID = Value
            End Set
        End Property

        <SimpleFieldMapping("DatasourceID"), DisplayName("DatasourceID")> _
        Public Property DatasourceID() As Integer
            Get
                Return _datasourceID
            End Get
            Set(ByVal Value As Integer)
                _datasourceID = Value
            End Set
        End Property

        <SimpleFieldMapping("FieldName"), DisplayName("FieldName")> _
        Public Property FieldName() As String
            Get
                Return _fieldName
            End Get
            Set(ByVal Value As String)
                _fieldName = Value
            End Set
        End Property

        <SimpleFieldMapping("DisplayName"), DisplayName("DisplayName")> _
        Public Property DisplayName() As String
            Get
                Return _displayName
            End Get
            Set(ByVal Value As String)
                _displayName = Value
            End Set
        End Property

        <SimpleFieldMapping("Datatype"), DisplayName("Datatype")> _
        Public Property Datatype() As DataTypeEnum
            Get
                Return _datatype
            End Get
            Set(ByVal Value As DataTypeEnum)
                _datatype = Value
            End Set
        End Property

        <SimpleFieldMapping("Width"), DisplayName("Width")> _
        Public Property Width() As Integer
            Get
                Return _width
            End Get
            Set(ByVal Value As Integer)
                _width = Value
            End Set
        End Property

        ''' <summary>
        ''' A composite format for the value, e.g. "{0:d}"; empty shows the value as is.
        ''' </summary>
        <SimpleFieldMapping("DataFormat"), DisplayName("DataFormat")> _
        Public Property DataFormat() As String
            Get
                Return _dataFormat
            End Get
            Set(ByVal Value As String)
                _dataFormat = Value
            End Set
        End Property

        <SimpleFieldMapping("Aggregation"), DisplayName("Aggregation")> _
        Public Property Aggregation() As AggregationTypeEnum
            Get
                Return _aggregation
            End Get
            Set(ByVal Value As AggregationTypeEnum)
                _aggregation = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter boxes DatasourceFieldID. The setter needs a value CInt can convert: Nothing
        ''' gives 0 and non-numeric text throws.
        ''' </summary>
        Public Overrides Property ID() As Object
            Get
                Return Me.DatasourceFieldID
            End Get
            Set(ByVal Value As Object)
                Me.DatasourceFieldID = CInt(Value)
            End Set
        End Property

    End Class

End Namespace
