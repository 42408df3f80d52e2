' Builds a bug-fix time sheet from TT_EntryLog, restricted to tasks of TaskType 2 in vwTasks_Lite.
' Logged Duration is summed per task, user and project, and each row carries the estimated
' duration, project title and user display name. Params(0) selects one project, and zero switches
' to the project list in Params(4) combined with a date range. Rows come ordered by project ID.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_ReportBugFixSheet
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_ReportBugFixSheet")
    End Sub

    Private Sub GetReport() Handles MyBase.OnExecute
        Dim sqlQuery As String
        ' Params(1) is the start date and Params(2) the end date, as in the other report commands.
        Dim projectid As Integer = CInt(Params(0))
        Dim StartDate As DateTime = CDate(Params(1))
        Dim EndDate As DateTime = CDate(Params(2))

        Dim UserID As Integer = CInt(Params(3))
        Dim ProjectIDs As Object = Params(4)

        ' A project ID of 0 takes the date-bounded multi-project branch; any other value reports
        ' only that project.
        If projectid = 0 Then

            ' The placeholders run end date, start date, then project list, matching the argument
            ' order at the call below. Both date bounds are inclusive, so entries dated on the
            ' start or end day are counted. TaskID and Title are each selected twice, under
            ' TSTaskID/TaskTitle and BugID/BugSummary, so the result offers both column names.
            sqlQuery = "SELECT Sum(lg.Duration) AS TotalDuration, " & _
                            "lg.TaskID, " & _
                            "lg.UserID,  " & _
                            "ts.EstDuration AS EstDuration, " & _
                            "pj.Name AS ProjectTitle, " & _
                            "us.DisplayName AS UserDisplayName,pj.ProjectID, ts.TaskID AS TSTaskID, ts.Title AS TaskTitle, " & _
                            "ts.TaskID BugID, ts.Title as BugSummary " & _
                            "FROM TT_EntryLog AS lg " & _
                            "INNER Join vwTasks_Lite AS ts ON ts.TaskID=lg.TaskID " & _
                            "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                            "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                            "WHERE lg.EntryDate <= ? AND	lg.EntryDate >= ? AND lg.ProjectID IN ? AND ts.TaskType = 2 " & _
                            "GROUP BY lg.TaskID, lg.UserID, ts.EstDuration," & _
                            "pj.Name, us.DisplayName, pj.ProjectID, ts.TaskID, ts.Title " & _
                            "ORDER BY pj.ProjectID"

            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, EndDate, StartDate, ProjectIDs)))

        Else

            ' The single project ID is concatenated into the SQL text as an integer, and this
            ' WHERE has no date condition, so all logged time on that project's type-2 tasks is
            ' summed.
            sqlQuery = "SELECT Sum(lg.Duration) AS TotalDuration, " & _
                            "lg.TaskID, " & _
                            "lg.UserID,  " & _
                            "ts.EstDuration AS EstDuration, " & _
                            "pj.Name AS ProjectTitle, " & _
                            "us.DisplayName AS UserDisplayName,pj.ProjectID, ts.TaskID AS TSTaskID, ts.Title AS TaskTitle, " & _
                            "ts.TaskID BugID, ts.Title as BugSummary " & _
                            "FROM TT_EntryLog AS lg " & _
                            "INNER Join vwTasks_Lite AS ts ON ts.TaskID=lg.TaskID " & _
                            "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                            "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                            "WHERE ts.TaskType = 2 AND lg.ProjectID = " & projectid.ToString() & _
                            " GROUP BY lg.TaskID, lg.UserID, ts.EstDuration," & _
                            "pj.Name, us.DisplayName, pj.ProjectID, ts.TaskID, ts.Title " & _
                            "ORDER BY pj.ProjectID"

            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, EndDate, StartDate, projectid)))

        End If

    End Sub
End Class

End Namespace
