''' <summary>
''' Describes a report data source run through the stored procedure sp_ReportBugFixSheet: it
''' declares the bug columns, marks TotalDuration for summing, adds a TotalPerProject result that
''' sums it, and registers the five named parameters in a fixed order.
''' </summary>
Public Class RDS_BugTimeSpent
    Inherits ReportDataSourceCommand

    Protected Overrides Sub FillFieldDescriptions()
        AddField("ProjectID", 5)
        AddField("ProjectTitle", 20)
        AddField("UserDisplayName", 20)
        AddField("BugID", 5)
        AddField("BugSummary", 30)
        AddField("EstDuration", 7)
        AddField("TotalDuration", 7, RDSFieldDescription.AggregationTypeEnum.Sum)
        AddAggResultField("TotalPerProject", "TotalDuration", 11, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        _params.Add(New RDSParameter("ProjID"))
        _params.Add(New RDSParameter("dtFrom"))
        _params.Add(New RDSParameter("dtTo"))
        _params.Add(New RDSParameter("QUserID"))
        _params.Add(New RDSParameter("projects"))
    End Sub

    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportBugFixSheet"
    End Function
End Class
