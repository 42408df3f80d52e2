' Returns every individual time entry for a set of projects within an inclusive date range, with
' project, task and user names, description and billable flag, ordered by date, user and task.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectDetailed
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectDetailed")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            Dim sql As String = "SELECT pj.Name as ProjectTitle, lg.EntryDate, lg.Duration, lg.TaskID as TaskID, ts.Title AS TaskTitle, us.UserID, us.DisplayName AS UserDisplayName,lg.Description AS Descr, lg.Billable AS lgBill " & _
            "FROM TT_EntryLog AS lg " & _
            "INNER Join TT_Users AS us ON us.UserID=lg.UserID " & _
            "INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
            "INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID " & _
            "WHERE lg.ProjectID IN ? AND lg.EntryDate >= ? AND lg.EntryDate <= ? " & _
            "ORDER BY EntryDate, us.UserID, ts.TaskID"
            ' A single project ID is wrapped in a one-element array, e.g. 5 becomes {5}, so the IN
            ' placeholder always gets an array. This rewrites Params itself.
            If (Not Params(0).GetType.IsArray) Then
                Params(0) = New Integer() {Params(0)}
            End If
            ' Params must be in the order project IDs, start date, end date.
            sqlCmd = Provider.GetGenericCommand(sql, Params)

            SetOutput(Provider.ExecuteDataset(sqlCmd))

        End Sub

    End Class
End Namespace
