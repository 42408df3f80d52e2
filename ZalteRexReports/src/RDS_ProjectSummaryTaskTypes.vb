Public Class RDS_ProjectSummaryTaskTypes
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
            .GroupFormatted = True
        End With
        Me.AddField("TaskType", 30)
        ' Third group-formatted field, after ProjectTitle and CompanyName.
        With Me.AddField("UserDisplayName", 50)
            .GroupFormatted = True
        End With
        Me.AddField("TotalDuration", 20, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        Me.AddParams("ProjectID", "stdate", "endate")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectOnTaskTypesPerUser"
    End Function
    ''' <summary>
    ''' A scalar ProjectID means one project, so ProjectTitle gets width -1; any non-array
    ''' value, including 0, triggers this, and an array ProjectID restores the width of 10.
    ''' </summary>
    Protected Overrides Function GetDataInt() As System.Data.DataTable
        If Not Me("ProjectID").GetType.IsArray Then
            Me.FieldDescByName("ProjectTitle").Width = -1
        Else
            Me.FieldDescByName("ProjectTitle").Width = 10
        End If
        Return MyBase.GetDataInt()
    End Function
#End Region
End Class
