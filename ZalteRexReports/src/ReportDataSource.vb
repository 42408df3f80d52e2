''' <summary>
''' Base for report data sources. A subclass declares its parameters and field descriptions, which
''' the constructor collects by calling FillParameters and then FillFieldDescriptions, and it
''' supplies rows through GetDataInt. Callers set parameter values through the default indexer and
''' then call GetData. GetData adds a column for each calculated field and returns the table's
''' default view. Aggregated fields are linked to their result fields when the result fields are
''' registered.
''' </summary>
Public MustInherit Class ReportDataSource
    Private _noDataMsg As String = "No data retrieved"
    Protected _params As RDSParamCollection = New RDSParamCollection
    Protected _fielddescs As RDSFieldDescCollection = New RDSFieldDescCollection

    Protected MustOverride Sub FillParameters()
    Protected MustOverride Sub FillFieldDescriptions()
    Protected MustOverride Function GetDataInt() As System.Data.DataTable


    Public Property NoDataMessage() As String
        Get
            Return _noDataMsg
        End Get
        Set(ByVal Value As String)
            _noDataMsg = Value
        End Set
    End Property

    ''' <summary>
    ''' As the default property, it lets a subclass write Me("ProjectID") and a caller write
    ''' ds("ProjectID"); lookup and storage are handled by RDSParamCollection.
    ''' </summary>
    Default Public Property ParamValue(ByVal paramName As String) As Object
        Get
            Return _params(paramName)
        End Get
        Set(ByVal Value As Object)
            _params(paramName) = Value
        End Set
    End Property

    Public ReadOnly Property FieldDescs() As RDSFieldDescCollection
        Get
            Return _fielddescs
        End Get
    End Property

    ''' <summary>
    ''' Returns the names of GroupFormatted fields in the order they were added, or an empty array
    ''' when no field is grouped.
    ''' </summary>
    Public ReadOnly Property GroupedFieldDescNames() As String()
        Get
            Dim lst As New ArrayList
            Dim fld As RDSFieldDescription
            For Each fld In Me._fielddescs
                If fld.GroupFormatted Then
                    lst.Add(fld.FieldName)
                End If
            Next
            Return lst.ToArray(GetType(String))
        End Get
    End Property
    Public ReadOnly Property FieldDescByName(ByVal fieldName As String) As RDSFieldDescription
        Get
            Dim fld As RDSFieldDescription
            For Each fld In _fielddescs
                ' The match ignores case, so "projecttitle" finds ProjectTitle; if names are
                ' duplicated, the first one added wins.
                If fld.FieldName.ToLower() = fieldName.ToLower Then
                    Return fld
                End If
            Next
            ' Reached when no field matches, so AddAggResultField and the GetDataInt overrides
            ' throw on a misspelt name.
            Throw New ReportsException("A field '" & fieldName & "' not found in RDS")
        End Get
    End Property

    Protected Function AddField(ByVal fieldName As String, Optional ByVal width As Double = 0, Optional ByVal aggType As RDSFieldDescription.AggregationTypeEnum = RDSFieldDescription.AggregationTypeEnum.None, Optional ByVal defValue As String = "", Optional ByVal displayName As String = _
    "") As RDSFieldDescription
        Dim displayNameInt As String
        ' For RDS_Summary and TotalDuration, the lookup tries "RDS_Summary_TotalDuration", then
        ' "RDS_AllReports_TotalDuration", and finally falls back to "{TotalDuration}".
        If displayName = "" Then
            displayNameInt = Common.Configuration.ResourceProvider.GetResourceString(Me.GetType.Name & "_" & fieldName)
        Else
            displayNameInt = displayName
        End If
        ' Reached only when no display name was passed and the type-specific resource returned
        ' Nothing.
        If displayNameInt Is Nothing Then displayNameInt = Common.Configuration.ResourceProvider.GetResourceString("RDS_AllReports_" & fieldName)
        If displayNameInt Is Nothing Then displayNameInt = "{" & fieldName & "}"
        Dim fld As New RDSFieldDescription(fieldName, displayNameInt, aggType, RDSFieldDescription.FieldTypeEnum.Data, Nothing, width, defValue)

        Me._fielddescs.Add(fld)
        Return fld
    End Function

    Protected Function AddAggResultField(ByVal fieldName As String, ByVal aggregatedFieldName As String, Optional ByVal width As Double = 0, Optional ByVal aggType As RDSFieldDescription.AggregationTypeEnum = RDSFieldDescription.AggregationTypeEnum.None) As RDSFieldDescription
        Dim fld As RDSFieldDescription = Me.AddField(fieldName, width, aggType)
        fld.FieldType = RDSFieldDescription.FieldTypeEnum.Calculated
        ' The aggregated field must already exist, so the order of calls in FillFieldDescriptions
        ' matters.
        Me.FieldDescByName(aggregatedFieldName).AggResultField = fld

        Return fld

    End Function
    Protected Function AddCalculatedField(ByVal fieldName As String, ByVal expression As String, Optional ByVal width As Double = 0, Optional ByVal aggType As RDSFieldDescription.AggregationTypeEnum = RDSFieldDescription.AggregationTypeEnum.None) As RDSFieldDescription
        Dim fld As RDSFieldDescription = Me.AddField(fieldName, width, aggType)
        fld.FieldType = RDSFieldDescription.FieldTypeEnum.Calculated
        ' GetData applies this string as the DataColumn expression, which ADO.NET evaluates
        ' against the table's other columns.
        fld.Expression = expression

        Return fld
    End Function

    Protected Sub AddParam(ByVal paramName As String)
        _params.Add(New RDSParameter(paramName))
    End Sub
    Protected Sub AddParam(ByVal paramName As String, ByVal operationType As RDSParameter.OperationType)
        _params.Add(New RDSParameter(paramName, operationType))
    End Sub
    Protected Sub AddParams(ByVal ParamArray paramNames() As String)
        For Each paramName As String In paramNames
            Me.AddParam(paramName)
        Next
    End Sub

    Public Sub New()
        ' These overridable calls run during base construction, before a subclass's own field
        ' initializers, so the overrides must not depend on those fields.
        Me.FillParameters()
        Me.FillFieldDescriptions()
    End Sub
    Public Function GetData() As System.Data.DataView
        Dim dt As System.Data.DataTable = Me.GetDataInt()
        Dim fld As RDSFieldDescription
        For Each fld In _fielddescs
            If fld.FieldType = RDSFieldDescription.FieldTypeEnum.Calculated Then
                ' Columns.Add(name) creates a String column, and a name already present in the
                ' table makes ADO.NET throw DuplicateNameException.
                Dim dc As System.Data.DataColumn = dt.Columns.Add(fld.FieldName)
                ' Fields from AddAggResultField get no Expression here, so their column is added
                ' without one.
                If fld.Expression <> String.Empty Then
                    dc.Expression = fld.Expression
                End If
            End If
        Next
        Return dt.DefaultView
    End Function
End Class
