Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping

Namespace Entities

    ''' <summary>
    ''' A report data source (RG_DataSource): a query with '?' parameter markers, its parameters
    ''' and the fields it returns.
    ''' </summary>
    <TableMapping("RG_DataSource")> _
    <CommonReference(GetType(DatasourceField), "DatasourceFields")> _
    <CommonReference(GetType(DatasourceParam), "DatasourceParams")> _
    Public Class Datasource
        Inherits Entity

        ''' <summary>
        ''' Primary key backing field; ID reads and writes the same value through DatasourceID, so
        ''' the two never differ.
        ''' </summary>
        Private _datasourceID As Integer
        Private _name As String
        Private _internalID As String
        ''' <summary>
        ''' Holds the query with its '?' markers; the class summary ties each marker, by position,
        ''' to a parameter in Params.
        ''' </summary>
        Private _queryText As String
        ''' <summary>
        ''' Cache for Params; it stays Nothing until Params is first read, and after that it is kept
        ''' for the life of this object.
        ''' </summary>
        Private _params As DatasourceParamCollection

        <PrimaryKeyMapping("DatasourceID"), DisplayName("DatasourceID")> _
        Public Property DatasourceID() As Integer
            Get
                Return _datasourceID
            End Get
            Set(ByVal Value As Integer)
                _datasourceID = Value
            End Set
        End Property

        <SimpleFieldMapping("Name"), DisplayName("Name")> _
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        <SimpleFieldMapping("InternalID"), DisplayName("InternalID")> _
        Public Property InternalID() As String
            Get
                Return _internalID
            End Get
            Set(ByVal Value As String)
                _internalID = Value
            End Set
        End Property

        <SimpleFieldMapping("QueryText"), DisplayName("QueryText")> _
        Public Property QueryText() As String
            Get
                Return _queryText
            End Get
            Set(ByVal Value As String)
                _queryText = Value
            End Set
        End Property

        ''' <summary>
        ''' Calls Load1toNReference again on each read and keeps nothing here, unlike Params. It
        ''' uses the name given by the CommonReference attribute on the class and casts the result
        ''' to a plain EntityCollection. That is the list type DACDatasourceFields names.
        ''' </summary>
        Public ReadOnly Property Fields() As EntityCollection
            Get
                Return CType(Me.Load1toNReference("DatasourceFields"), EntityCollection)
            End Get
        End Property

        ''' <summary>
        ''' Loaded once per object, so values set on the parameters stay until the query runs.
        ''' </summary>
        Public ReadOnly Property Params() As DatasourceParamCollection
            Get
                ' Only the first read loads the parameters. Later reads return the same
                ' collection, so a Value set on a parameter is still there at run time. Rows
                ' changed in storage after that first read are not seen by this object. The cast
                ' needs the loaded list to be a DatasourceParamCollection, the type
                ' DACDatasourceParams names.
                If _params Is Nothing Then
                    _params = CType(Me.Load1toNReference("DatasourceParams"), DatasourceParamCollection)
                End If
                Return _params
            End Get
        End Property

        Public Overrides Property ID() As Object
            Get
                Return Me.DatasourceID
            End Get
            Set(ByVal Value As Object)
                ' CInt accepts any numeric or numeric-text value. Nothing becomes 0, 7.6 becomes 8
                ' and 2.5 becomes 2 (rounding to even). Text that is not a number throws
                ' InvalidCastException.
                Me.DatasourceID = CInt(Value)
            End Set
        End Property

    End Class

End Namespace
