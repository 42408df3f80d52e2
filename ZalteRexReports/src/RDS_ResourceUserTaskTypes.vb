''' <summary>
''' Defines a task-type breakdown of time per project, grouped on ProjectID and ProjectTitle, with
''' TotalDuration summed and no calculated fields.
''' </summary>
Public Class RDS_ResourceUserTaskTypes
    Inherits ReportDataSourceCommand

#Region " Overrides "
    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("TaskType", 30)
        ' Grouped fields appear in GroupedFieldDescNames in the order they were added: ProjectID
        ' first, then ProjectTitle.
        With Me.AddField("ProjectID", 5)
            .GroupFormatted = True
        End With
        With Me.AddField("ProjectTitle", 39)
            .GroupFormatted = True
        End With
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
        End With
        Me.AddField("TotalDuration", 11, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub


    Protected Overrides Sub FillParameters()
        Me.AddParams("UserID", "stdate", "endate", "projects", "ShowAll", "QUserID")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportResourceUserOnTaskTypesPerProject"
    End Function
#End Region

End Class
