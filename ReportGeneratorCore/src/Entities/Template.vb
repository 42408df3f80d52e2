Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping

Namespace Entities

    ''' <summary>
    ''' A custom report (RG_Template): a data source, the fields shown and the filter of the
    ''' current run.
    ''' </summary>
    <TableMapping("RG_Template")> _
    <CommonReference(GetType(TemplateField), "TemplateFields")> _
    Public Class Template
        Inherits Entity
        Implements IComparable

        ''' <summary>
        ''' Primary key; ID mirrors it.
        ''' </summary>
        Private _templateID As Integer
        Private _name As String
        ''' <summary>
        ''' 0 means no data source is chosen, and then Datasource returns Nothing without a lookup.
        ''' </summary>
        Private _datasourceID As Integer
        ''' <summary>
        ''' Cache for the Datasource property. It is only reused while its DatasourceID still equals
        ''' _datasourceID.
        ''' </summary>
        Private _datasource As Datasource
        ''' <summary>
        ''' Not mapped, so the filter lives only on this instance and is not stored with the report.
        ''' </summary>
        Private _filter As SimpleFilter

        <PrimaryKeyMapping("TemplateID"), DisplayName("TemplateID")> _
        Public Property TemplateID() As Integer
            Get
                Return _templateID
            End Get
            Set(ByVal Value As Integer)
                _templateID = Value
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

        <SimpleFieldMapping("DatasourceID"), DisplayName("DatasourceID")> _
        Public Property DatasourceID() As Integer
            Get
                Return _datasourceID
            End Get
            Set(ByVal Value As Integer)
                _datasourceID = Value
            End Set
        End Property

        ''' <summary>
        ''' The data source of DatasourceID, or Nothing while none is chosen.
        ''' </summary>
        Public ReadOnly Property Datasource() As Datasource
            Get
                If _datasourceID = 0 Then Return Nothing
                ' Reloads when nothing is cached or DatasourceID has changed since the last load.
                ' For example, if the cache holds data source 5 and DatasourceID is set to 7, the
                ' next read finds 7. Because the cached Datasource keeps its own Params, parameter
                ' values survive repeated reads only while DatasourceID stays the same.
                If _datasource Is Nothing OrElse _datasource.DatasourceID <> _datasourceID Then
                    _datasource = CType(MapperRegistry.GetMapper(GetType(Datasource)).Find(_datasourceID), Datasource)
                End If
                Return _datasource
            End Get
        End Property

        ''' <summary>
        ''' Like Datasource.Fields, this calls Load1toNReference on every read and keeps no copy
        ''' here. The result is cast to TemplateFieldCollection so FindField can be used.
        ''' </summary>
        Public ReadOnly Property Fields() As TemplateFieldCollection
            Get
                Return CType(Me.Load1toNReference("TemplateFields"), TemplateFieldCollection)
            End Get
        End Property

        ''' <summary>
        ''' The conditions the rows of the next run must meet; Nothing for all rows.
        ''' </summary>
        Public Property Filter() As SimpleFilter
            Get
                Return _filter
            End Get
            Set(ByVal Value As SimpleFilter)
                _filter = Value
            End Set
        End Property

        Public Overrides Property ID() As Object
            Get
                Return Me.TemplateID
            End Get
            Set(ByVal Value As Object)
                Me.TemplateID = CInt(Value)
            End Set
        End Property

        ''' <summary>
        ''' Reports sort by name.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' Case-insensitive comparison under the current culture. obj must be a Template, or
            ' the cast throws.
            Return String.Compare(Me.Name, CType(obj, Template).Name, True)
        End Function

    End Class

End Namespace
