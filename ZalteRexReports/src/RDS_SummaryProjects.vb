''' <summary>
''' Defines per-project time totals grouped on ProjectName, with TotalDuration summed and no
''' calculated fields.
''' </summary>
Public Class RDS_SummaryProjects
    Inherits ReportDataSourceCommand


#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("ProjectID", 5)
        With Me.AddField("ProjectName", 70)
            .GroupFormatted = True
        End With
        Me.AddField("TotalDuration", 12, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    ''' <summary>
    ''' Uses the same three parameters, in the same order, as RDS_Summary, RDS_SummaryCategory and
    ''' RDS_SummaryCustomer.
    ''' </summary>
    Protected Overrides Sub FillParameters()
        Me.AddParam("stdate")
        Me.AddParam("endate")
        Me.AddParam("projects")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectSummaryRange"
    End Function
#End Region
End Class
