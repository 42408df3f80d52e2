' Sums the logged duration per project for the given date range and project IDs, returning project
' ID, name and total ordered by project ID.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectSummaryRange
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectSummaryRange")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand

            ' The user join drops entries whose user is missing from TT_Users. Params must be
            ' start date, end date, project IDs, matching the placeholder order.
            Dim sql As String = "SELECT lg.ProjectID as ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectName" & _
            " FROM TT_EntryLog AS lg" & _
            " INNER Join TT_Projects AS pj ON pj.ProjectID = lg.ProjectID" & _
            " INNER Join TT_Users AS us ON us.UserID = lg.UserID" & _
            " WHERE lg.EntryDate >= ? AND lg.EntryDate <= ?	AND lg.ProjectID IN ?" & _
            " GROUP BY lg.ProjectID, pj.Name ORDER BY lg.ProjectID"

            sqlCmd = Provider.GetGenericCommand(sql, Params)
            SetOutput(Provider.ExecuteDataset(sqlCmd))
        End Sub

    End Class
End Namespace
