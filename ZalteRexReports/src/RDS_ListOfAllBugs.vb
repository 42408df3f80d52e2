''' <summary>
''' Defines a flat bug-list report with eight columns grouped on ProjectTitle, with DateOpened shown
''' as a short date. Its six parameters are registered in the order they are given to AddParams.
''' </summary>
Public Class RDS_ListOfAllBugs
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        Me.AddField("TaskID", 5)
        Me.AddField("Summary", 35)
        With Me.AddField("DateOpened", 12)
            ' {0:d} is the .NET short-date pattern, so the time part is left out of the formatted
            ' text.
            .FormatString = "{0:d}"
        End With
        Me.AddField("TypeName", 10)
        Me.AddField("PriorityName", 13)
        Me.AddField("StatusName", 5)
        Me.AddField("AssignedToUser", 10)
    End Sub

    Protected Overrides Sub FillParameters()
        Me.AddParams("RepType", "ProjID", "UserID", "projects", "dtFrom", "dtTo")
    End Sub
    Protected Overrides Function GetCommandName() As String
        Return "sp_ReportListOfAllBugs"
    End Function
#End Region
End Class
