' Totals the logged duration per user and task type for a set of projects within an inclusive date
' range, also returning the project title and customer name.
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectOnTaskTypesPerUser
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectOnTaskTypesPerUser")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            Dim Dset As New DataSet
            Dim resManager = ZalteRex.Common.Configuration.ResourceProvider
            ' A lone project ID is wrapped into a one-element Integer array inside Params(0), so
            ' the IN placeholder receives an array.
            If (Not Params(0).GetType.IsArray) Then
                Params(0) = New Integer() {Params(0)}
            End If
            ' Grouping uses the task type name rather than its ID, so types that share a name
            ' merge into one row. With no ORDER BY, row order is left to the database. A missing
            ' customer gives a null CompanyName.
            Dim sql As String = _
            "SELECT Sum(lg.Duration) AS TotalDuration," & _
            "us.DisplayName AS UserDisplayName, us.UserID," & _
            " tt.TypeName as TaskType ," & _
            " pj.Name as ProjectTitle, cd.CompanyName" & _
            " FROM TT_EntryLog AS lg" & _
            " INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID" & _
            " INNER JOIN TT_Users AS us ON us.UserID=lg.UserID" & _
            " INNER JOIN TT_Tasks AS ts ON ts.TaskID=lg.TaskID" & _
            " INNER JOIN DD_TaskTypes as tt ON tt.ID = ts.TaskType" & _
            " LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" & _
            " WHERE lg.ProjectID IN ? AND lg.EntryDate >= ? AND lg.EntryDate <= ?" & _
            " GROUP BY lg.UserID, us.DisplayName, us.UserID, tt.TypeName, pj.Name, cd.CompanyName "

            ' Params must be in the order project IDs, start date, end date.
            sqlCmd = Provider.GetGenericCommand(sql, Params)
            Dset = Provider.ExecuteDataset(sqlCmd)
            SetOutput(Dset)
        End Sub

    End Class
End Namespace
