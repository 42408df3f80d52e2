''' <summary>
''' Describes a report of time totals per task type and project: four columns, with TotalDuration
''' summed, and four parameters (dtFrom, dtTo, ProjID, projects) passed to the named command.
''' </summary>
Public Class RDS_CustomerRepSummaryOnTaskTypes
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("TaskType", 30)
        Me.AddField("ProjectID", 5)
        Me.AddField("ProjectTitle", 45)
        Me.AddField("TotalDuration", 20, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub


    Protected Overrides Sub FillParameters()
        ' Adding to _params directly has the same effect as calling AddParam for each name.
        Me._params.Add(New RDSParameter("dtFrom"))
        Me._params.Add(New RDSParameter("dtTo"))
        Me._params.Add(New RDSParameter("ProjID"))
        Me._params.Add(New RDSParameter("projects"))
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportCustomerOnTaskTypes"
    End Function
#End Region
End Class
