Imports Solvetix.Core.Attributes
Imports Solvetix.Core.Mapping

Namespace Entities

    ''' <summary>
    ''' A field of a custom report (RG_TemplateField): which data source field it shows, and how.
    ''' </summary>
    <TableMapping("RG_TemplateField")> _
    Public Class TemplateField
        Inherits Entity
        Implements IComparable

        ''' <summary>
        ''' Primary key; CompareTo also uses it to break ties between equal SortOrders.
        ''' </summary>
        Private _templateFieldID As Integer
        ''' <summary>
        ''' Owning report; the New(dsField) constructor leaves it at 0, so it must be set before the
        ''' field belongs to a report.
        ''' </summary>
        Private _templateID As Integer
        ''' <summary>
        ''' Which DatasourceField this shows. The DatasourceField property compares it with the
        ''' cached object to decide when to reload.
        ''' </summary>
        Private _datasourceFieldID As Integer
        ''' <summary>
        ''' Copied from the data source field at creation. FieldFilterCondition uses this copy as
        ''' the DataRow column name, and FindField matches on it.
        ''' </summary>
        Private _fieldName As String
        Private _displayName As String
        ''' <summary>
        ''' A stored copy of the data source field's type. Later changes on either side are not
        ''' carried over to the other.
        ''' </summary>
        Private _datatype As DataTypeEnum
        Private _width As Integer
        Private _fontName As String
        Private _fontSize As Integer
        Private _fontBold As Boolean
        Private _fontItalic As Boolean
        Private _fontUnderline As Boolean
        ''' <summary>
        ''' AlignmentEnum has no 0 member, so without this initializer a new field would hold a
        ''' value outside Left, Center and Right.
        ''' </summary>
        Private _align As AlignmentEnum = AlignmentEnum.Left
        ''' <summary>
        ''' First key in CompareTo; lower values come first.
        ''' </summary>
        Private _sortOrder As Integer
        ''' <summary>
        ''' Defaults to Asc (0).
        ''' </summary>
        Private _sortDirection As SortDirectionEnum
        ''' <summary>
        ''' Defaults to None (0).
        ''' </summary>
        Private _defaultFilterType As DefaultFilterTypeEnum
        ''' <summary>
        ''' Cache for the DatasourceField property. The New(dsField) constructor fills it so the
        ''' first read needs no lookup.
        ''' </summary>
        Private _datasourceField As DatasourceField

        ''' <summary>
        ''' Leaves every field at its default: IDs 0, strings Nothing and Align Left.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' A new field showing dsField under its own name, type and width.
        ''' </summary>
        Public Sub New(ByVal dsField As DatasourceField)
            ' Copies the key, name, display name, type and width. Fonts, sorting, alignment and
            ' the default filter keep their defaults. Passing Nothing throws
            ' NullReferenceException here.
            _datasourceFieldID = dsField.DatasourceFieldID
            _fieldName = dsField.FieldName
            _displayName = dsField.DisplayName
            _datatype = dsField.Datatype
            _width = dsField.Width
            ' Primes the cache with the very object copied from. The DatasourceField property then
            ' returns it while DatasourceFieldID is unchanged.
            _datasourceField = dsField
        End Sub

        <PrimaryKeyMapping("TemplateFieldID"), DisplayName("TemplateFieldID")> _
        Public Property TemplateFieldID() As Integer
            Get
                Return _templateFieldID
            End Get
            Set(ByVal Value As Integer)
                _templateFieldID = Value
            End Set
        End Property

        <SimpleFieldMapping("TemplateID"), DisplayName("TemplateID")> _
        Public Property TemplateID() As Integer
            Get
                Return _templateID
            End Get
            Set(ByVal Value As Integer)
                _templateID = Value
            End Set
        End Property

        <SimpleFieldMapping("DatasourceFieldID"), DisplayName("DatasourceFieldID")> _
        Public Property DatasourceFieldID() As Integer
            Get
                Return _datasourceFieldID
            End Get
            Set(ByVal Value As Integer)
                _datasourceFieldID = Value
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

        <SimpleFieldMapping("FontName"), DisplayName("FontName")> _
        Public Property FontName() As String
            Get
                Return _fontName
            End Get
            Set(ByVal Value As String)
                _fontName = Value
            End Set
        End Property

        <SimpleFieldMapping("FontSize"), DisplayName("FontSize")> _
        Public Property FontSize() As Integer
            Get
                Return _fontSize
            End Get
            Set(ByVal Value As Integer)
                _fontSize = Value
            End Set
        End Property

        <SimpleFieldMapping("FontBold"), DisplayName("FontBold")> _
        Public Property FontBold() As Boolean
            Get
                Return _fontBold
            End Get
            Set(ByVal Value As Boolean)
                _fontBold = Value
            End Set
        End Property

        <SimpleFieldMapping("FontItalic"), DisplayName("FontItalic")> _
        Public Property FontItalic() As Boolean
            Get
                Return _fontItalic
            End Get
            Set(ByVal Value As Boolean)
                _fontItalic = Value
            End Set
        End Property

        <SimpleFieldMapping("FontUnderline"), DisplayName("FontUnderline")> _
        Public Property FontUnderline() As Boolean
            Get
                Return _fontUnderline
            End Get
            Set(ByVal Value As Boolean)
                _fontUnderline = Value
            End Set
        End Property

        <SimpleFieldMapping("Align"), DisplayName("Align")> _
        Public Property Align() As AlignmentEnum
            Get
                Return _align
            End Get
            Set(ByVal Value As AlignmentEnum)
                _align = Value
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

        <SimpleFieldMapping("SortDirection"), DisplayName("SortDirection")> _
        Public Property SortDirection() As SortDirectionEnum
            Get
                Return _sortDirection
            End Get
            Set(ByVal Value As SortDirectionEnum)
                _sortDirection = Value
            End Set
        End Property

        ''' <summary>
        ''' The stored column is DefaultFilter while the property and display name are
        ''' DefaultFilterType; renaming one does not rename the other.
        ''' </summary>
        <SimpleFieldMapping("DefaultFilter"), DisplayName("DefaultFilterType")> _
        Public Property DefaultFilterType() As DefaultFilterTypeEnum
            Get
                Return _defaultFilterType
            End Get
            Set(ByVal Value As DefaultFilterTypeEnum)
                _defaultFilterType = Value
            End Set
        End Property

        Public ReadOnly Property DatasourceField() As DatasourceField
            Get
                ' Reloads when nothing is cached or DatasourceFieldID was changed after the last
                ' load. With the parameterless constructor the ID is 0, so the first read calls
                ' Find(0).
                If _datasourceField Is Nothing OrElse _datasourceField.DatasourceFieldID <> _datasourceFieldID Then
                    _datasourceField = CType(MapperRegistry.GetMapper(GetType(DatasourceField)).Find(_datasourceFieldID), DatasourceField)
                End If
                Return _datasourceField
            End Get
        End Property

        Public Overrides Property ID() As Object
            Get
                Return Me.TemplateFieldID
            End Get
            Set(ByVal Value As Object)
                Me.TemplateFieldID = CInt(Value)
            End Set
        End Property

        ''' <summary>
        ''' Fields order by SortOrder, then by creation.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' obj must be a TemplateField, or the cast throws.
            Dim other As TemplateField = CType(obj, TemplateField)
            ' Different SortOrders decide alone; for example, 2 against 1 gives a positive result.
            If Me.SortOrder <> other.SortOrder Then Return Me.SortOrder.CompareTo(other.SortOrder)
            ' Ties fall back to TemplateFieldID. For example, SortOrder 1 with IDs 10 and 12 gives
            ' -1, so ID 10 comes first. Two unsaved fields both have ID 0 and compare as equal.
            Return Me.TemplateFieldID.CompareTo(other.TemplateFieldID)
        End Function

    End Class

    ''' <summary>
    ''' Typed list for a report's fields; Template.Fields casts the loaded list to it.
    ''' </summary>
    Public Class TemplateFieldCollection
        Inherits EntityCollection

        ''' <summary>
        ''' The field of that field name (case ignored), or Nothing.
        ''' </summary>
        Public Function FindField(ByVal fieldName As String) As TemplateField
            ' Linear scan returning the first field whose FieldName matches under a
            ' current-culture, case-insensitive compare.
            For Each field As TemplateField In Me
                If String.Compare(field.FieldName, fieldName, True) = 0 Then Return field
            Next
            Return Nothing
        End Function

    End Class

End Namespace
