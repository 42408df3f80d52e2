''' <summary>
''' Defines a task list grouped on ProjectName and CompanyName, with EstCompletionDate in short-date
''' form, filtered by ProjectID, UserID and the stdate/endate pair.
''' </summary>
Public Class RDS_ProjectTasksFor
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("ProjectName", 10)
            .GroupFormatted = True
        End With
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
            .GroupFormatted = True
        End With
        Me.AddField("TaskID", 10)
        Me.AddField("TaskTitle", 35)
        Me.AddField("CategoryName", 15)
        Me.AddField("StatusName", 15)
        With Me.AddField("EstCompletionDate", 15)
            .FormatString = "{0:d}"
        End With
    End Sub

    Protected Overrides Sub FillParameters()
        ' With no GetDataInt override here, ProjectID reaches the base query exactly as given,
        ' without the permission split done in RDS_ProjectTasks.
        Me.AddParams("ProjectID", "UserID", "stdate", "endate")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectTasksFor"
    End Function
#End Region
End Class
