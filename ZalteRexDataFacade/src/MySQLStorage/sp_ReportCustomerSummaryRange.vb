' Builds a time-per-task report: it sums the logged durations in TT_EntryLog, grouped by user,
' project and task, within an inclusive date range, and hands the resulting DataSet to SetOutput.
' The constructor registers GetReport as the OnExecute handler, so the query runs only when the
' base command executes, and it reads its inputs from Params.
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
    Public Class sp_ReportCustomerSummaryRange
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportCustomerSummaryRange")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            ' Params layout: 0 is the start date, 1 the end date, 2 the project selector and 3 a
            ' collection of project IDs.
            Dim sDateFr As Date = Params(0)
            Dim sDateTo As Date = Params(1)
            Dim assign As Integer = Params(2)

            Dim Prms As Object = Params(3)
            Dim Dset As DataSet
            ' A selector of 0 means the ID collection in Params(3) is used. Any other value is
            ' itself the single project ID, e.g. 7 reports project 7 only and Params(3) is
            ' ignored.
            If assign = 0 Then
                Dim sql As String = "SELECT lg.UserID, lg.ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectTitle, us.DisplayName AS UserDisplayName, lg.TaskID, ts.Title AS TaskTitle FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID = lg.ProjectID INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID INNER Join TT_Users AS us " & _
                "ON us.UserID = lg.UserID WHERE lg.EntryDate <= ? AND lg.EntryDate >= ? AND lg.ProjectID IN ? GROUP BY lg.UserID, us.DisplayName, lg.ProjectID, pj.Name, lg.TaskID, ts.Title ORDER BY lg.UserID, lg.ProjectID, lg.TaskID"

                ' Values follow the placeholder order, which puts the upper date bound first, so
                ' sDateTo comes before sDateFr.
                sqlCmd = Provider.GetGenericCommand(sql, New Object() {sDateTo, sDateFr, Prms})
            Else
                Dim sql As String = "SELECT lg.UserID, lg.ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectTitle, us.DisplayName AS UserDisplayName, lg.TaskID, ts.Title AS TaskTitle FROM TT_EntryLog AS lg INNER Join TT_Projects AS pj ON pj.ProjectID = lg.ProjectID INNER Join TT_Tasks AS ts ON ts.TaskID=lg.TaskID INNER Join TT_Users AS us " & _
                "ON us.UserID = lg.UserID WHERE lg.ProjectID = ? AND lg.EntryDate <= ? AND lg.EntryDate >= ? GROUP BY lg.UserID, us.DisplayName, lg.ProjectID, pj.Name, lg.TaskID, ts.Title ORDER BY lg.UserID, lg.ProjectID, lg.TaskID"
                ' Here the selector fills the first placeholder as the project ID, and the dates
                ' follow with the upper bound first.
                sqlCmd = Provider.GetGenericCommand(sql, New Object() {assign, sDateTo, sDateFr})
            End If
            Dset = Provider.ExecuteDataset(sqlCmd)
            SetOutput(Dset)

        End Sub

    End Class
End Namespace
