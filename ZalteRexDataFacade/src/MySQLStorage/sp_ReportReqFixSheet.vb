' Reports time spent on request tasks (TaskType 3 in vwTasks_Lite), summing the logged duration
' per task and user together with the task's estimated duration and the project and user names,
' ordered by project ID. ReportType 0 covers a project ID collection within a date range, and any
' other value is taken as one project ID.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportReqFixSheet
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportReqFixSheet")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            ' Params layout: 0 is the report type, 1 the start date, 2 the end date, 3 a project
            ' ID and 4 a project ID collection.
            Dim ReportType As Integer = Params(0)
            Dim sDate As Date = Params(1)
            Dim eDate As Date = Params(2)
            Dim ProjectID As Integer = Params(3)
            Dim IDs = Params(4)

            If (ReportType = 0) Then
                ' EstDuration belongs to the task, so it repeats on each user row, e.g. a task
                ' logged by users 3 and 5 yields two rows with the same EstDuration.
                Dim sql As String = "" & _
                "SELECT Sum(lg.Duration) AS TotalDuration, lg.TaskID, lg.UserID, " & _
                " ts.EstDuration AS EstDuration, pj.Name AS ProjectTitle, us.DisplayName AS UserDisplayName," & _
                "pj.ProjectID, ts.TaskID AS TSTaskID, ts.Title AS TaskTitle, ts.TaskID ReqID, ts.Title as ReqSummary" & _
                " FROM TT_EntryLog AS lg" & _
                " INNER Join vwTasks_Lite AS ts ON ts.TaskID=lg.TaskID" & _
                " INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" & _
                " INNER JOIN TT_Users AS us ON us.UserID=lg.UserID" & _
                " WHERE lg.EntryDate <= ? AND" & _
                "	lg.EntryDate >= ? AND lg.ProjectID IN ? AND ts.TaskType = 3" & _
                " GROUP BY lg.TaskID, lg.UserID, ts.EstDuration," & _
                "pj.Name, us.DisplayName, pj.ProjectID, ts.TaskID, ts.Title" & _
                " ORDER BY pj.ProjectID"
                ' The placeholder order puts the upper date bound first, so eDate comes before
                ' sDate, followed by the ID collection.
                sqlCmd = Provider.GetGenericCommand(sql, New Object() {eDate, sDate, IDs})
            Else
                ' This branch embeds the project ID in the text and has no date condition, so
                ' entries from every date are summed.
                Dim sql As String = "" & _
                "SELECT Sum(lg.Duration) AS TotalDuration, lg.TaskID, lg.UserID, " & _
                " ts.EstDuration AS EstDuration, pj.Name AS ProjectTitle, us.DisplayName AS UserDisplayName," & _
                "pj.ProjectID, ts.TaskID AS TSTaskID, ts.Title AS TaskTitle, ts.TaskID ReqID, ts.Title as ReqSummary" & _
                " FROM TT_EntryLog AS lg" & _
                " INNER Join vwTasks_Lite AS ts ON ts.TaskID=lg.TaskID" & _
                " INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" & _
                " INNER JOIN TT_Users AS us ON us.UserID=lg.UserID" & _
                " WHERE ts.TaskType = 3 AND lg.ProjectID = " & ReportType.ToString & _
                " GROUP BY lg.TaskID, lg.UserID, ts.EstDuration," & _
                "pj.Name, us.DisplayName, pj.ProjectID, ts.TaskID, ts.Title" & _
                " ORDER BY pj.ProjectID"

                sqlCmd = Provider.GetGenericCommand(sql, New Object() {eDate, sDate, ReportType})
            End If

            SetOutput(Provider.ExecuteDataset(sqlCmd))

        End Sub

    End Class
End Namespace
