' Sums logged duration per task category and project over a date range, joining each log entry's
' task to its category, with rows ordered by category name. Entries whose task has no category row
' are dropped by the inner join.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_ReportCategorySummaryRange
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_ReportCategorySummaryRange")
    End Sub

    Private Sub GetReport() Handles MyBase.OnExecute
        Dim sqlQuery As String = "	SELECT lg.ProjectID AS ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectName, cat.Name as Category " & _
                                        "FROM TT_EntryLog AS lg INNER Join TT_Projects " & _
                                        "AS pj ON pj.ProjectID = lg.ProjectID " & _
                                        "INNER JOIN TT_Tasks AS ts ON ts.TaskID = lg.TaskID " & _
                                        "INNER JOIN TT_Categories AS cat ON cat.CategoryID = ts.CategoryID " & _
                                        "WHERE lg.EntryDate >= ? AND lg.EntryDate <= ? AND lg.ProjectID IN ? " & _
                                        "GROUP BY cat.Name, lg.ProjectID, pj.Name ORDER BY cat.Name"
        ' The whole Params array is bound positionally: start date, end date, then the project
        ' list for the IN placeholder.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params)))
    End Sub
End Class

End Namespace
