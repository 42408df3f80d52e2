''' <summary>
''' Defines a per-user project summary grouped on ProjectTitle and CompanyName. TotalDuration is
''' summed and linked to a calculated TotalByPerson field. GetDataInt sets the ProjectTitle width
''' depending on whether ProjectID holds one value or an array, then runs the base query.
''' </summary>
Public Class RDS_ProjectSummary
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("UserDisplayName", 30)
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
            .GroupFormatted = True
        End With
        Me.AddField("TaskID", 20)
        Me.AddField("TaskTitle", 30)
        Me.AddField("TotalDuration", 30, RDSFieldDescription.AggregationTypeEnum.Sum)
        ' Comes after TotalDuration because AddAggResultField finds that field by name and sets
        ' its AggResultField to this new description.
        Me.AddAggResultField("TotalByPerson", "TotalDuration", 15, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        Me.AddParams("ProjectID", "stdate", "endate")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectProjSummary"
    End Function
    ''' <summary>
    ''' Any non-array ProjectID sets the ProjectTitle width to -1; an array ProjectID restores
    ''' the width of 10.
    ''' </summary>
    Protected Overrides Function GetDataInt() As System.Data.DataTable
        ' A scalar ProjectID such as 5 gives width -1; an Integer array such as {5, 8} gives 10.
        If Not Me("ProjectID").GetType.IsArray Then
            Me.FieldDescByName("ProjectTitle").Width = -1
        Else
            Me.FieldDescByName("ProjectTitle").Width = 10
        End If
        Return MyBase.GetDataInt()
    End Function
#End Region
End Class
