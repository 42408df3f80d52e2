''' <summary>
''' Defines a per-category time summary filtered by stdate, endate and projects, with TotalDuration
''' summed and linked to a calculated TotalByCategory field.
''' </summary>
Public Class RDS_SummaryCategory
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("Category", 30)
        Me.AddField("ProjectID", 10)
        Me.AddField("ProjectName", 40)
        Me.AddField("TotalDuration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
        ' Added after TotalDuration, which AddAggResultField must find by name; the result field's
        ' own aggregation is None.
        Me.AddAggResultField("TotalByCategory", "TotalDuration", 20, RDSFieldDescription.AggregationTypeEnum.None)
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParam("stdate")
        Me.AddParam("endate")
        Me.AddParam("projects")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportCategorySummaryRange"
    End Function
#End Region
End Class
