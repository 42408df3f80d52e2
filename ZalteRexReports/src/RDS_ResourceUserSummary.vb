''' <summary>
''' Defines a per-project, per-task time summary for a user, with TotalDuration summed and linked to
''' the calculated TotalByPerson field, filtered by dates, projects and showall.
''' </summary>
Public Class RDS_ResourceUserSummary
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("ProjectID", 10)
        Me.AddField("ProjectTitle", 30)
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
        End With
        Me.AddField("TaskID", 10)
        Me.AddField("TaskTitle", 30)
        Me.AddField("TotalDuration", 15, RDSFieldDescription.AggregationTypeEnum.Sum)
        ' TotalByPerson is a calculated field, so GetData adds it as an extra column after the
        ' query has run.
        Me.AddAggResultField("TotalByPerson", "TotalDuration", 15, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParams("UserID", "stdate", "endate", "projects", "showall")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportResourceUserSummary"
    End Function
#End Region
End Class
