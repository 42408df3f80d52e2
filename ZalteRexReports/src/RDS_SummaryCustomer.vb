''' <summary>
''' Defines a per-customer time summary over projects, filtered by stdate, endate and projects, with
''' TotalDuration summed into a calculated TotalByCustomer field.
''' </summary>
Public Class RDS_SummaryCustomer
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("Customer", 30)
            ' AddField created this description with an empty default, so the text is set
            ' afterwards on the returned object.
            .DefaultValue = "Not specified"
        End With
        Me.AddField("ProjectID", 10)
        Me.AddField("ProjectName", 40)
        Me.AddField("TotalDuration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
        Me.AddAggResultField("TotalByCustomer", "TotalDuration", 20, RDSFieldDescription.AggregationTypeEnum.None)
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParam("stdate")
        Me.AddParam("endate")
        Me.AddParam("projects")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportCustomerSummaryRange_Summary"
    End Function
#End Region
End Class
