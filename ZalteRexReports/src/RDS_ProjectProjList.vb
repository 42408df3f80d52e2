''' <summary>
''' Defines a project list report with six plain columns and no grouping or totals, filtered by the
''' userID and projectID parameters.
''' </summary>
Public Class RDS_ProjectProjList
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        Me.AddField("ProjectID", 20)
        Me.AddField("ProjectTitle", 50)
        With Me.AddField("CompanyName", 30)
            .DefaultValue = "Not specified"
        End With
        Me.AddField("StatusName", 10)
        Me.AddField("EstCompletionDate", 15)
        Me.AddField("EstDuration", 15)
    End Sub
    Protected Overrides Sub FillParameters()
        ' Equivalent to AddParams("userID", "projectID"); parameters enter the collection in
        ' registration order.
        Me.AddParam("userID")
        Me.AddParam("projectID")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportProjectProjList"
    End Function
#End Region
End Class
