' Describes one grouping of a report data source. The constructor resolves the given names to
' field descriptions, in order, and stores an aggregation type for every field. Each type starts
' as that field's default and can be changed through the default indexer.
Imports System.Web.UI.WebControls
Imports ZalteRex.Web.Common.WebExtenders

Public Class RTGroup
  Protected _rds As ReportDataSource

  Public Sub New(ByVal rds As ReportDataSource, ByVal ParamArray groupFieldNames() As String)
    _rds = rds
    ' With no names, the upper bound is -1 and the array is empty.
    ReDim _groupfields(groupFieldNames.GetLength(0) - 1)
    Dim i As Integer
    For i = 0 To groupFieldNames.GetLength(0) - 1
      _groupfields(i) = _rds.FieldDescByName(groupFieldNames(i))
    Next

    Dim fd As RDSFieldDescription
    For Each fd In _rds.FieldDescs
      ' Hashtable.Add throws if two field descriptions share a FieldName.
      _aggregates.Add(fd.FieldName, fd.DefaultAggregationType)
    Next
  End Sub

  Private _groupfields() As RDSFieldDescription
  Public ReadOnly Property GroupFields() As RDSFieldDescription()
    Get
      Return _groupfields
    End Get
  End Property

  Private _aggregates As New System.Collections.Hashtable()
  Default Public Property FieldAggregationType(ByVal fieldName As String) As RDSFieldDescription.AggregationTypeEnum
    Get
      ' A field name not in the table yields Nothing, which converts to the enum's zero value.
      Return CType(_aggregates(fieldName), RDSFieldDescription.AggregationTypeEnum)
    End Get
    Set(ByVal Value As RDSFieldDescription.AggregationTypeEnum)
      _aggregates(fieldName) = Value
    End Set
  End Property
End Class

Public Class RTGroupCollection

  Inherits System.Collections.ArrayList


  Public Sub Add(ByVal group As RTGroup)
    MyBase.Add(group)
  End Sub
End Class
