' Returns each time-log entry in an inclusive date range, one row per entry, with duration, task
' title, task type, project title and user. Params holds the start date, end date, a project ID
' and a project list; a project ID of 0 selects the list. The resulting dataset is set as output,
' with its first table's default view sorted by date, project and task.
Imports Solvetix.Core.Data
Imports ZalteRex.Common

Namespace MySQLStorage

Public Class sp_ReportCustomerDetailed
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_ReportCustomerDetailed")
    End Sub

    Private Sub RepCustDetailed() Handles MyBase.OnExecute
        Dim strSQL As String
        ' This empty DataSet is replaced by the query result in either branch.
        Dim rs As New DataSet
        Dim sd As DateTime = CDate(Params(0))
        Dim ed As DateTime = CDate(Params(1))
        Dim pjID As Integer = CInt(Params(2))
        Dim pj As Object = Params(3)
        ' An ID of 0 filters by the list in Params(3); any other value filters on that single
        ' project.
        If pjID = 0 Then
            ' BETWEEN includes both end dates. The inner join to DD_TaskTypes drops entries whose
            ' task type has no row there. The left join to TT_CustomerDetails keeps entries whose
            ' project has no customer details.
            strSQL = "SELECT lg.EntryDate, " & _
                    "lg.Duration, " & _
                    "lg.TaskID, " & _
                    "lg.ProjectID," & _
                    "pj.Name AS ProjectTitle, " & _
                    "ts.Title AS TaskTitle, " & _
                    "ts.TaskType, " & _
                    "us.DisplayName AS UserDisplayName, " & _
                    "us.UserID , lg.Description AS lgDesc " & _
                    "FROM TT_EntryLog AS lg " & _
                    "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                    "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                    "INNER JOIN TT_Tasks AS ts ON ts.TaskID=lg.TaskID " & _
                    "INNER JOIN DD_TaskTypes as tt ON tt.ID = ts.TaskType " & _
                    "LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID " & _
                    "WHERE lg.EntryDate BETWEEN ? AND ? AND lg.ProjectID IN ? "
            rs = Provider.ExecuteDataset(Provider.GetGenericCommand(strSQL, sd, ed, pj))
            ' The SQL has no ORDER BY, so ordering lives on the DataView. Callers reading
            ' Tables(0).DefaultView see rows by EntryDate, then ProjectID, then TaskID, while
            ' Tables(0).Rows stay in query order.
            rs.Tables(0).DefaultView.Sort = "EntryDate,ProjectID,TaskID"
        Else
            strSQL = "SELECT lg.EntryDate, " & _
                   "lg.Duration, " & _
                   "lg.TaskID, " & _
                   "lg.ProjectID," & _
                   "pj.Name AS ProjectTitle, " & _
                   "ts.Title AS TaskTitle, " & _
                   "ts.TaskType, " & _
                   "us.DisplayName AS UserDisplayName, " & _
                   "us.UserID , lg.Description AS lgDesc " & _
                   "FROM TT_EntryLog AS lg " & _
                   "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                   "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                   "INNER JOIN TT_Tasks AS ts ON ts.TaskID=lg.TaskID " & _
                   "INNER JOIN DD_TaskTypes as tt ON tt.ID = ts.TaskType " & _
                   "LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID " & _
                   "WHERE lg.EntryDate BETWEEN ? AND ? AND lg.ProjectID = ? "
            ' The third placeholder takes the integer project ID instead of the list.
            rs = Provider.ExecuteDataset(Provider.GetGenericCommand(strSQL, sd, ed, pjID))
            rs.Tables(0).DefaultView.Sort = "EntryDate,ProjectID,TaskID"
        End If
        SetOutput(rs)
    End Sub

End Class

End Namespace
