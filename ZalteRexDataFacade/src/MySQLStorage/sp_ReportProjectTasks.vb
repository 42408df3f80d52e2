' Lists the tasks of a project set together with the time each task's assignee logged on it.
' Params picks one main filter: overdue tasks, tasks due between today and a report date, tasks in
' projects where a user holds RoleID 2, or tasks started in a date range. Optional assignee and
' start-date filters are then appended, and the placeholder values grow in step with the SQL text.
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectTasks
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectTasks")
            AddHandler OnExecute, AddressOf GetReport
        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            ' A lone project ID becomes a one-element array, so Projs and the IN placeholders
            ' always get an array.
            If Not (Params(0).GetType.IsArray) Then
                Params(0) = New Integer() {Params(0)}
            End If
            Dim Projs() As Integer = Params(0)
            Dim ReportDate As Date = Params(1)
            Dim AssignedTo As Integer = Params(2)
            Dim FilterAssigned As Boolean = Params(3)

            Dim sDate As Date = Params(5)
            Dim eDate As Date = Params(6)

            Dim onlyDateMode As Integer = 0

            ' When Params(7) is absent or cannot be converted, the exception is swallowed and
            ' onlyDateMode stays 0.
            Try
                onlyDateMode = Params(7)
            Catch ex As Exception
            End Try

            Dim Dset As DataSet

            Dim sql As String

            ' TimeOnTask sums only the assignee's own log entries for the task, and it is null
            ' when there are none.
            sql = "SELECT ts.TaskID, " & _
            "ts.EstCompletionDate, ts.EstDuration, " & _
            "ts.CategoryID, ts.Title TaskTitle, " & _
            "ts.ProjectTitle, ts.StatusName, ts.TreatAsCompleted, " & _
            "ts.CompanyName, " & _
            "ts.CategoryName, " & _
            "ts.TaskTypeName TaskType, ts.AssignedToName AssigneeDisplayName, ts.AssignedToId AssignedTo, " & _
            "(SELECT SUM(lg.Duration) FROM TT_EntryLog lg WHERE lg.TaskID = ts.TaskID AND " & _
            "ts.AssignedToId = lg.UserID) TimeOnTask " & _
            "FROM vwTaskAssignee_Lite ts WHERE (1=1)"

            Dim commandParams() As Object
            ' DateTime.Today carries a midnight time, so this branch needs ReportDate to be
            ' exactly today's midnight. The third branch runs only when ReportDate is
            ' Date.MaxValue and AssignedTo is negative, and it flips the sign, e.g. -12 selects
            ' user 12.
            If (ReportDate = DateTime.Today) Then
                sql &= " AND (ts.ProjectID IN ?) AND ts.EstCompletionDate < ? AND ts.TreatAsCompleted <> 1 "
                commandParams = New Object() {Projs, ReportDate}
            ElseIf (ReportDate <> Date.MaxValue) Then
                sql &= " AND ts.ProjectID IN ? AND ts.EstCompletionDate <= ? AND ts.EstCompletionDate >= ? AND ts.TreatAsCompleted <> 1 "
                commandParams = New Object() {Projs, ReportDate, DateTime.Today}
            ElseIf (AssignedTo < 0) Then
                sql &= " AND ts.ProjectID IN (SELECT ProjectID FROM TT_ProjectMembers tpm WHERE tpm.RoleID = 2 AND tpm.UserID = ? AND tpm.ProjectID IN ?) "
                commandParams = New Object() {-AssignedTo, Projs}
            Else
                sql &= " AND ts.ProjectID IN ? AND ((ts.StartDate >=  ? AND ts.StartDate <= ?) OR (ts.StartDate  IS NULL))"
                commandParams = New Object() {Projs, sDate, eDate}
            End If
            If (FilterAssigned) Then
                sql = sql & " AND ts.AssignedToId = " & AssignedTo.ToString
            End If
            If onlyDateMode Then
                sql = sql.Replace("vwTaskAssignee_Lite", "vwTaskAssignee") & " AND ((ts.StartDate >=  ? AND ts.StartDate <= ?) OR (ts.StartDate IS NULL)) "
                ' ReDim takes an upper bound, so Length + 1 adds two slots. A two-value array
                ' becomes four, with sDate at index 2 and eDate at index 3, matching the two
                ' placeholders appended last.
                ReDim Preserve commandParams(commandParams.Length + 1)
                commandParams(commandParams.Length - 2) = sDate
                commandParams(commandParams.Length - 1) = eDate
            End If

            ' ORDER BY must be appended after every filter clause.
            sql &= " ORDER BY ts.ProjectTitle, ts.TaskID "
            sqlCmd = Provider.GetGenericCommand(sql, commandParams)
            Dset = Provider.ExecuteDataset(sqlCmd)
            SetOutput(Dset)

        End Sub
    End Class
End Namespace
