''' <summary>
''' Defines a per-requirement time report listing estimated and summed durations per user. The sum
''' also feeds the calculated TotalPerProject field, and the five parameters are added straight to
''' _params.
''' </summary>
Public Class RDS_ReqTimeSpent
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("ProjectID", 5)
        Me.AddField("ProjectTitle", 5)
        Me.AddField("UserDisplayName", 15)
        Me.AddField("ReqID", 5)
        Me.AddField("ReqSummary", 30)
        Me.AddField("EstDuration", 7)
        Me.AddField("TotalDuration", 7, RDSFieldDescription.AggregationTypeEnum.Sum)
        ' Follows TotalDuration because the lookup inside AddAggResultField throws
        ' ReportsException for a field that has not been added yet.
        Me.AddAggResultField("TotalPerProject", "TotalDuration", 11, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        Me._params.Add(New RDSParameter("ProjID"))
        Me._params.Add(New RDSParameter("dtFrom"))
        Me._params.Add(New RDSParameter("dtTo"))
        Me._params.Add(New RDSParameter("QUserID"))
        Me._params.Add(New RDSParameter("projects"))
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportReqFixSheet"
    End Function

#End Region

End Class
