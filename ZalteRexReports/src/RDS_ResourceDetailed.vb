''' <summary>
''' Defines a per-entry time report listing dated entries with their project and task. Duration is
''' summed into the calculated TotalPP field, and six parameters are registered, including projects,
''' ShowAll and QUserID.
''' </summary>
Public Class RDS_ResourceDetailed
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("EntryDate", 7)
            .FormatString = "{0:d}"
            ' With GroupFormatted set to False, GroupedFieldDescNames leaves EntryDate out.
            .GroupFormatted = False
        End With
        Me.AddField("ProjectID", 3)
        Me.AddField("ProjectTitle", 10)
        Me.AddField("TaskID", 3)
        Me.AddField("TaskTitle", 14)
        Me.AddField("Duration", 7, RDSFieldDescription.AggregationTypeEnum.Sum)
        Me.AddField("Descr", 46)
        With Me.AddAggResultField("TotalPP", "Duration", 10, RDSFieldDescription.AggregationTypeEnum.Sum)
        End With
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParams("UserID", "stdate", "endate", "projects", "ShowAll", "QUserID" _
        )
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportResourceDetailed"
    End Function
#End Region
End Class
