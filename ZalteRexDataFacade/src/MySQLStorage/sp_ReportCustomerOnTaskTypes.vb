' Totals logged time per task type name, project and customer company over an inclusive date
' range, either for one project or for a list of projects. Params holds the start date, end date,
' a project ID and the project list, and an ID of 0 means the list is used. Each branch sets its
' dataset directly as the command's output.
Imports Solvetix.Core.Data
Imports ZalteRex.Common

Namespace MySQLStorage

Public Class sp_ReportCustomerOnTaskTypes
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_ReportCustomerOnTaskTypes")
    End Sub

    Private Sub GetReport() Handles MyBase.OnExecute
        Dim strSQL As String
        Dim sd As DateTime = CType(Params(0), DateTime)
        Dim ed As DateTime = CType(Params(1), DateTime)
        Dim pjID As Integer = CInt(Params(2))
        Dim pj As Object = Params(3)
        Dim ds As New DataSet()
        Dim res As IResourceProvider = Configuration.ResourceProvider
        If pjID = 0 Then
            ' Grouping by type name, project name, project ID and company name gives one row per
            ' task type within each project. CompanyName comes from a left join, so projects
            ' without a customer details row still appear, with a null company.
            strSQL = "SELECT Sum(lg.Duration) AS TotalDuration, " & _
                        "tt.TypeName as TaskType, " & _
                                "pj.Name as ProjectTitle, " & _
                                "pj.ProjectID, " & _
                                "cd.CompanyName " & _
                                "FROM TT_EntryLog AS lg " & _
                                "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                                "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                                "INNER JOIN TT_Tasks AS ts ON ts.TaskID=lg.TaskID " & _
                                "INNER JOIN DD_TaskTypes as tt ON tt.ID = ts.TaskType " & _
                                "LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID " & _
                                "WHERE lg.EntryDate BETWEEN ? AND ? AND lg.ProjectID IN ? " & _
                                "GROUP BY tt.TypeName, pj.Name, pj.ProjectID, cd.CompanyName "
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(strSQL, sd, ed, pj)))
        Else
            ' This is the same aggregation restricted to the single project in pjID, which is
            ' bound to the third placeholder.
            strSQL = "SELECT Sum(lg.Duration) AS TotalDuration, " & _
                        "tt.TypeName as TaskType, " & _
                                "pj.Name as ProjectTitle, " & _
                                "pj.ProjectID, " & _
                                "cd.CompanyName " & _
                                "FROM TT_EntryLog AS lg " & _
                                "INNER JOIN TT_Projects AS pj ON pj.ProjectID=lg.ProjectID " & _
                                "INNER JOIN TT_Users AS us ON us.UserID=lg.UserID " & _
                                "INNER JOIN TT_Tasks AS ts ON ts.TaskID=lg.TaskID " & _
                                "INNER JOIN DD_TaskTypes as tt ON tt.ID = ts.TaskType " & _
                                "LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID " & _
                                "WHERE lg.EntryDate BETWEEN ? AND ? AND lg.ProjectID = ? " & _
                                "GROUP BY tt.TypeName, pj.Name, pj.ProjectID, cd.CompanyName "
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(strSQL, sd, ed, pjID)))
        End If
    End Sub
End Class

End Namespace
