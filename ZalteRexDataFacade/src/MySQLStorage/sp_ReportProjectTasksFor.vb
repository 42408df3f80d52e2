' Lists the vwTaskAssignee tasks assigned to one user and created within an inclusive date range,
' optionally limited to one project, ordered by project title.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportProjectTasksFor
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportProjectTasksFor")
            AddHandler OnExecute, AddressOf GetReport
        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            Dim RangeType As Integer = Params(0)
            Dim UserID As Integer = Params(1)

            Dim sql As String

            ' RangeType 0 means every project. Any other value is used as the project ID, e.g. 6
            ' limits the list to project 6. The user and project IDs go into the text, and only
            ' the dates in Params(2) and Params(3) are bound.
            If RangeType = 0 Then
                sql = "SELECT ts.*, ts.Title TaskTitle, ts.ProjectTitle ProjectName FROM vwTaskAssignee ts WHERE ts.AssignedToId = " & UserID.ToString & " AND ts.CreationDate BETWEEN ? AND ? ORDER BY ts.ProjectTitle"
            Else
                sql = "SELECT ts.*, ts.Title TaskTitle, ts.ProjectTitle ProjectName FROM vwTaskAssignee ts WHERE ts.AssignedToId = " & UserID.ToString & " AND ts.ProjectID = " & RangeType.ToString & " AND ts.CreationDate BETWEEN ? AND ? ORDER BY ts.ProjectTitle"
            End If


            sqlCmd = Provider.GetGenericCommand(sql, New Object() {Params(2), Params(3)})
            SetOutput(Provider.ExecuteDataset(sqlCmd))
        End Sub

    End Class
End Namespace
