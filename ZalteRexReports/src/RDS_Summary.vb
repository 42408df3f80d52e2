''' <summary>
''' Defines a per-user time summary filtered by stdate, endate and projects, with TotalDuration
''' summed and linked to a calculated TotalByPerson field.
''' </summary>
Public Class RDS_Summary
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("UserDisplayName", 30)
        Me.AddField("ProjectID", 10)
        Me.AddField("ProjectName", 40)
        Me.AddField("TotalDuration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
        ' The result field itself gets aggregation None, while TotalDuration keeps Sum.
        Me.AddAggResultField("TotalByPerson", "TotalDuration", 20, RDSFieldDescription.AggregationTypeEnum.None)
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParam("stdate")
        Me.AddParam("endate")
        Me.AddParam("projects")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportResourceSummaryRange"
    End Function
#End Region
End Class
