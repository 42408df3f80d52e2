''' <summary>
''' Describes a request-list report to its base command class. FillFieldDescriptions declares seven
''' columns with widths, FillParameters names six parameters, and GetCommandName supplies the
''' command name. The two date columns get short-date formatting, and every column except AssignedTo
''' is group-formatted.
''' </summary>
Public Class RDS_ListOfAllRequests
    Inherits ReportDataSourceCommand

#Region " Overrides "

    Protected Overrides Sub FillFieldDescriptions()
        With Me.AddField("ProjectTitle", 10)
            .GroupFormatted = True
        End With
        With Me.AddField("TaskID", 5)
            .GroupFormatted = True
        End With
        With Me.AddField("Summary", 35)
            .GroupFormatted = True
        End With

        With Me.AddField("DateEntered", 12)
            ' "{0:d}" renders a date value as the current culture's short date, without the time
            ' of day.
            .FormatString = "{0:d}"
            .GroupFormatted = True
        End With
        With Me.AddField("StatusChangeDate", 15)
            .FormatString = "{0:d}"
            .GroupFormatted = True
        End With

        With Me.AddField("StatusName", 5)
            .GroupFormatted = True
        End With
        ' AssignedTo is the only ungrouped field; GroupedFieldDescNames returns ProjectTitle,
        ' TaskID, Summary, DateEntered, StatusChangeDate, StatusName in declaration order.
        Me.AddField("AssignedTo", 10)
    End Sub

    Protected Overrides Sub FillParameters()
        ' Same parameter set as RDS_ListOfAllBugs.
        Me.AddParams("RepType", "ProjID", "UserID", "projects", "dtFrom", "dtTo")
    End Sub
    Protected Overrides Function GetCommandName() As String
        ' The base class uses this name as its command.
        Return "sp_ReportListOfAllRequests"
    End Function
#End Region
End Class
