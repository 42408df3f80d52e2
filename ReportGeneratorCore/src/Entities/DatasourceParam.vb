Imports Solvetix.Core.Attributes

Namespace Entities

    ''' <summary>
    ''' A parameter of a data source query (RG_DatasourceParam). The i-th '?' of the query takes
    ''' the Value of the parameter with the i-th SortOrder.
    ''' </summary>
    <TableMapping("RG_DatasourceParam")> _
    Public Class DatasourceParam
        Inherits Entity
        Implements IComparable

        ''' <summary>
        ''' Primary key; ID mirrors it through CInt.
        ''' </summary>
        Private _datasourceParamID As Integer
        Private _datasourceID As Integer
        ''' <summary>
        ''' FindParam matches on this name with case ignored. Two parameters whose names differ only
        ''' in case cannot both be reached by name; the one earlier in the collection wins.
        ''' </summary>
        Private _name As String
        ''' <summary>
        ''' Decides which '?' of the query this parameter fills. CompareTo orders by it.
        ''' </summary>
        Private _sortOrder As Integer
        ''' <summary>
        ''' Not mapped to a column, so it lives only in memory. It survives because
        ''' Datasource.Params keeps the loaded collection.
        ''' </summary>
        Private _value As Object

        <PrimaryKeyMapping("DatasourceParamID"), DisplayName("DatasourceParamID")> _
        Public Property DatasourceParamID() As Integer
            Get
                Return _datasourceParamID
            End Get
            Set(ByVal Value As Integer)
                _datasourceParamID = Value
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

        <SimpleFieldMapping("Name"), DisplayName("Name")> _
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property

        <SimpleFieldMapping("SortOrder"), DisplayName("SortOrder")> _
        Public Property SortOrder() As Integer
            Get
                Return _sortOrder
            End Get
            Set(ByVal Value As Integer)
                _sortOrder = Value
            End Set
        End Property

        ''' <summary>
        ''' The value given to the query; not stored.
        ''' </summary>
        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(ByVal Value As Object)
                _value = Value
            End Set
        End Property

        Public Overrides Property ID() As Object
            Get
                Return Me.DatasourceParamID
            End Get
            Set(ByVal Value As Object)
                Me.DatasourceParamID = CInt(Value)
            End Set
        End Property

        ''' <summary>
        ''' Orders by SortOrder ascending, so sorting the collection with ArrayList.Sort lines the
        ''' parameters up with the '?' markers. For example, SortOrders 3, 1, 2 sort to 1, 2, 3. obj
        ''' must be a DatasourceParam, or the cast throws. Equal SortOrders compare as 0, and
        ''' ArrayList.Sort keeps no fixed order between such ties.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            Return Me.SortOrder.CompareTo(CType(obj, DatasourceParam).SortOrder)
        End Function

    End Class

    ''' <summary>
    ''' Typed list for a data source's parameters; DACDatasourceParams names it as its collection
    ''' type, which is why the cast in Datasource.Params holds.
    ''' </summary>
    Public Class DatasourceParamCollection
        Inherits EntityCollection

        ''' <summary>
        ''' The parameter of that name (case ignored), or Nothing.
        ''' </summary>
        Public Function FindParam(ByVal name As String) As DatasourceParam
            ' Linear scan returning the first match. String.Compare with ignoreCase True uses the
            ' current culture. A name of Nothing matches only a parameter whose Name is Nothing.
            For Each param As DatasourceParam In Me
                If String.Compare(param.Name, name, True) = 0 Then Return param
            Next
            Return Nothing
        End Function

    End Class

End Namespace
