' Defines two report data sources over the same parameters dtFrom, dtTo, ProjID and projects, in
' that order: a summary that sums TotalDuration per task and a detailed one that sums Duration.
' Each adds a TotalPerProject result aggregating its duration column by sum.
Imports ZalteRex.Reports.RDSParameter
Public Class RDS_CustomerRepSummary
    Inherits ReportDataSourceCommand

    Protected Overrides Sub FillFieldDescriptions()
        AddField("ProjectID", 5)
        AddField("ProjectTitle", 25)
        AddField("TaskID", 5)
        AddField("TaskTitle", 45)
        AddField("TotalDuration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
        AddAggResultField("TotalPerProject", "TotalDuration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        _params.Add(New RDSParameter("dtFrom"))
        _params.Add(New RDSParameter("dtTo"))
        _params.Add(New RDSParameter("ProjID"))
        _params.Add(New RDSParameter("projects"))
    End Sub

    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportCustomerSummaryRange"
    End Function
End Class
''' <summary>
''' Same parameter list as the summary, but calls sp_ReportCustomerDetailed and exposes EntryDate,
''' Duration and lgDesc instead of TotalDuration.
''' </summary>
Public Class RDS_CustomerRepDetailed
    Inherits ReportDataSourceCommand

    Protected Overrides Sub FillFieldDescriptions()
        ' The composite format {0:d} shows the date in the current culture's short date pattern,
        ' without the time.
        AddField("EntryDate", 5).FormatString = "{0:d}"
        AddField("ProjectID", 5)
        AddField("ProjectTitle", 25)
        AddField("TaskID", 5)
        AddField("TaskTitle", 25)
        AddField("Duration", 5, RDSFieldDescription.AggregationTypeEnum.Sum)
        AddField("lgDesc", 10)
        AddAggResultField("TotalPerProject", "Duration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        _params.Add(New RDSParameter("dtFrom"))
        _params.Add(New RDSParameter("dtTo"))
        _params.Add(New RDSParameter("ProjID"))
        _params.Add(New RDSParameter("projects"))
    End Sub

    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportCustomerDetailed"
    End Function
End Class
