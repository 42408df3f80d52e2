' Sums the logged duration per user and task across a set of projects within an inclusive date
' range, adding project, task, user and customer names, ordered by user and then task.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectProjSummary
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectProjSummary")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand

            ' Each task yields one row per user who logged time on it in the range.
            Dim sql As String = "SELECT Sum(lg.Duration) AS TotalDuration, lg.UserID, lg.TaskID, pj.Name as ProjectTitle, ts.Title AS TaskTitle, us.DisplayName AS UserDisplayName, cd.CompanyName" & _
            " FROM TT_EntryLog AS lg" & _
            " INNER Join TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" & _
            " INNER Join TT_Users AS us ON us.UserID=lg.UserID" & _
            " INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID" & _
            " LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" & _
            " WHERE lg.ProjectID IN ? AND lg.EntryDate >= ? AND lg.EntryDate <= ? GROUP BY lg.UserID, lg.TaskID, " & _
            "ts.Title, pj.Name, us.DisplayName, cd.CompanyName ORDER BY lg.UserID, lg.TaskID"
            ' A single project ID in Params(0) is replaced by a one-element array before binding,
            ' e.g. 9 becomes {9}. Params must then be IDs, start date, end date.
            If (Not Params(0).GetType.IsArray) Then
                Params(0) = New Integer() {Params(0)}
            End If
            sqlCmd = Provider.GetGenericCommand(sql, Params)
            SetOutput(Provider.ExecuteDataset(sqlCmd))
        End Sub

    End Class
End Namespace
