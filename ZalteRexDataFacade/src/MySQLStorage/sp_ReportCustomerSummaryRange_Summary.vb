' Sums the logged duration per project for the given project IDs and inclusive date range,
' attaches each project's customer name, and returns the DataSet ordered by customer.
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
    Public Class sp_ReportCustomerSummaryRange_Summary
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportCustomerSummaryRange_Summary")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            Dim Dset As DataSet
            ' The LEFT OUTER JOIN keeps projects with no matching customer, and their Customer is
            ' null. The task join drops log rows whose task is missing.
            Dim sql As String = "" & _
            "	SELECT lg.ProjectID AS ProjectID, Sum(Duration) AS TotalDuration, pj.Name AS ProjectName, cust.CompanyName as Customer" & _
            " FROM TT_EntryLog AS lg" & _
            " INNER Join TT_Projects AS pj ON pj.ProjectID = lg.ProjectID" & _
            " INNER JOIN TT_Tasks AS ts ON ts.TaskID = lg.TaskID" & _
            " LEFT OUTER JOIN TT_CustomerDetails AS cust ON cust.CustomerID = pj.CustomerID" & _
            " WHERE lg.EntryDate >= ?" & _
            " AND lg.EntryDate <= ?" & _
            " AND lg.ProjectID IN ?" & _
            " GROUP BY cust.CompanyName, lg.ProjectID, pj.Name ORDER BY cust.CompanyName"

            ' Params is passed through unchanged, so it must hold the start date, the end date and
            ' the project IDs in that order.
            sqlCmd = Provider.GetGenericCommand(sql, Params)
            Dset = Provider.ExecuteDataset(sqlCmd)
            SetOutput(Dset)

        End Sub

    End Class
End Namespace
