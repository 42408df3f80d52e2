''' <summary>
''' Defines a detailed per-entry report grouped on ProjectTitle. Duration is summed, and that sum
''' also feeds the calculated TotalByPerson field. GetDataInt sets the ProjectTitle width from the
''' runtime type of the ProjectID parameter and then delegates to the base query.
''' </summary>
Public Class RDS_ProjectDetailed
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("EntryDate", 10).FormatString = "{0:d}"
        Me.AddField("UserDisplayName", 25)
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        Me.AddField("TaskID", 10)
        Me.AddField("TaskTitle", 25)
        Me.AddField("Duration", 5, RDSFieldDescription.AggregationTypeEnum.Sum)
        Me.AddField("Descr", 20)
        ' Must follow Duration, because AddAggResultField looks that field up by name and throws
        ' ReportsException if it has not been added yet.
        Me.AddAggResultField("TotalByPerson", "Duration", 5, RDSFieldDescription.AggregationTypeEnum.Sum)
    End Sub

    Protected Overrides Sub FillParameters()
        Me.AddParams("ProjectID", "stdate", "endate")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectDetailed"
    End Function
    ''' <summary>
    ''' Non-array ProjectID sets ProjectTitle width -1; an array ProjectID restores the
    ''' width of 10.
    ''' </summary>
    Protected Overrides Function GetDataInt() As System.Data.DataTable
        ' ProjectID must hold a value before this runs, since its runtime type is read; the width
        ' change persists on the shared field description, which is why the Else branch sets it
        ' back.
        If Not Me("ProjectID").GetType.IsArray Then
            Me.FieldDescByName("ProjectTitle").Width = -1
        Else
            Me.FieldDescByName("ProjectTitle").Width = 10
        End If
        Return MyBase.GetDataInt()
    End Function
#End Region
End Class
