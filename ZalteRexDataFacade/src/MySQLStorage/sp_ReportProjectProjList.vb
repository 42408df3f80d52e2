' Lists the projects from a given ID set in which a given user is a member with RoleID 2, with
' estimated completion, estimated duration, status name and customer name.
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports System.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectProjList
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectProjList")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            Dim Dset As DataSet
            ' Only statuses of type 'Project' match. The customer join is outer, so projects
            ' without a customer still appear.
            Dim sql As String = "SELECT pj.ProjectID, pj.Name as ProjectTitle, pj.EstCompletionDate, pj.EstDuration, st.StatusName as StatusName, cd.CompanyName" & _
            " FROM TT_Projects as pj" & _
            " INNER JOIN TT_ProjectMembers AS mb ON pj.ProjectID = mb.ProjectID" & _
            " INNER JOIN DD_Statuses AS st ON st.Number = pj.Status" & _
            " LEFT OUTER JOIN TT_CustomerDetails cd ON cd.CustomerID = pj.CustomerID" & _
            " WHERE st.StatusType = 'Project' AND mb.UserID = ? AND mb.RoleID = 2 AND pj.ProjectID IN ?"

            ' Params must hold the user ID first and then the project ID collection. No array
            ' wrapping is done here.
            sqlCmd = Provider.GetGenericCommand(sql, Params)
            Dset = Provider.ExecuteDataset(sqlCmd)
            SetOutput(Dset)
        End Sub

    End Class
End Namespace
