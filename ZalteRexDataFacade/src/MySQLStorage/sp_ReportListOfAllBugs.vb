' Lists bug tasks (TaskType 2) from vwTaskAssignee that were created within an inclusive date
' range, either across a collection of projects or for one project, ordered by creation date and
' then task ID.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportListOfAllBugs
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportListOfAllBugs")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            ' Params layout: 0 is the range mode, 1 a single project ID, 2 a user ID, 3 a project
            ' ID collection, 4 the start date and 5 the end date.
            Dim Range As Integer = Params(0)
            Dim ProjectID As Integer = Params(1)
            Dim UserID As Integer = Params(2)
            Dim ProjectIDs = Params(3)
            Dim sDate As Date = Params(4)
            Dim eDate As Date = Params(5)

            ' Mode 1 filters on the collection in Params(3). Any other mode filters on the single
            ' ID in Params(1).
            If (Range = 1) Then
                ' BETWEEN includes both ends. The left join keeps bugs whose BugType has no
                ' DD_BugTypes entry, and those rows get a null TypeName.
                Dim sql As String = "SELECT *, tsa.Title AS Summary, tsa.TaskID as BugID, tsa.CreationDate DateOpened, bgt.Name TypeName, tsa.AssignedToName AssignedToUser " & _
                "FROM vwTaskAssignee tsa LEFT OUTER JOIN DD_BugTypes bgt ON bgt.Number = tsa.BugType" & _
                " WHERE tsa.ProjectID IN ? AND tsa.CreationDate BETWEEN ? AND ? AND TaskType = 2 ORDER BY tsa.CreationDate, tsa.TaskID "

                sqlCmd = Provider.GetGenericCommand(sql, New Object() {ProjectIDs, sDate, eDate})
            Else
                Dim sql As String = "SELECT *, tsa.Title AS Summary, tsa.TaskID as BugID, tsa.CreationDate DateOpened, bgt.Name TypeName, tsa.AssignedToName AssignedToUser " & _
                "FROM vwTaskAssignee tsa LEFT OUTER JOIN DD_BugTypes bgt ON bgt.Number = tsa.BugType" & _
                 " WHERE tsa.ProjectID = ? AND tsa.CreationDate BETWEEN ? AND ? AND TaskType = 2 ORDER BY tsa.CreationDate, tsa.TaskID "

                sqlCmd = Provider.GetGenericCommand(sql, New Object() {ProjectID, sDate, eDate})
            End If

            SetOutput(Provider.ExecuteDataset(sqlCmd))

        End Sub

    End Class
End Namespace
