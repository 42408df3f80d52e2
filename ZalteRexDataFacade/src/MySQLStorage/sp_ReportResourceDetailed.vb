' Lists one user's individual time entries within an inclusive date range and project set, with
' project, task and user names and the description, ordered by date, project and task. Unless
' Params(4) is true, the entries are further limited to projects where the user in Params(5) is a
' member.
Imports Solvetix.Core
Imports Solvetix.Core.Data

Namespace MySQLStorage
    Public Class sp_ReportResourceDetailed
        Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_ReportResourceDetailed")
            AddHandler OnExecute, AddressOf GetReport

        End Sub

        Private Sub GetReport()
            Dim sqlCmd As IDbCommand
            ' Params layout: 0 is the user whose entries are listed, 1 the start date, 2 the end
            ' date, 3 a project ID array, 4 the flag and 5 the current user ID.
            Dim UserID As Integer = Params(0)
            Dim sDate As Date = Params(1)
            Dim eDate As Date = Params(2)
            ' Params(3) must already be an array. Unlike some other reports, a lone ID is not
            ' wrapped here.
            Dim Prjids As Array = Params(3)
            Dim compl As Boolean = Params(4)
            Dim curuser As Integer = Params(5)

            If Not compl Then
                ' The membership join matches TT_ProjectMembers rows of curuser on the entry's
                ' project, of any role, so an entry is listed only if curuser belongs to that
                ' project.
                Dim sql As String = "" & _
                "SELECT lg.EntryDate, lg.Duration AS Duration," & _
                 " lg.TaskID, lg.ProjectID, pj.Name AS ProjectTitle, ts.Title AS TaskTitle, us.DisplayName AS UserDisplayName," & _
                 " us.UserID, lg.Description AS Descr" & _
                 " FROM TT_EntryLog AS lg" & _
                 " INNER JOIN TT_Users AS us ON us.UserID = lg.UserID" & _
                 " INNER JOIN TT_Projects AS pj ON pj.ProjectID = lg.ProjectID" & _
                 " INNER JOIN TT_Tasks AS ts ON ts.TaskID = lg.TaskID" & _
                 " INNER JOIN TT_ProjectMembers AS mb ON mb.ProjectID = lg.ProjectID" & _
                 " WHERE lg.UserID = ?" & _
                 "	AND lg.EntryDate >= ? AND lg.EntryDate <= ? AND mb.UserID=? AND lg.ProjectID IN ? ORDER BY lg.EntryDate, lg.ProjectID, lg.TaskID"
                ' Values follow the placeholder order: the listed user, the two dates, the current
                ' user, then the project IDs.
                sqlCmd = Provider.GetGenericCommand(sql, New Object() {UserID, sDate, eDate, curuser, Prjids})
            Else
                Dim sql As String = "" & _
               "SELECT lg.EntryDate, lg.Duration AS Duration," & _
                " lg.TaskID, lg.ProjectID, pj.Name AS ProjectTitle, ts.Title AS TaskTitle, us.DisplayName AS UserDisplayName," & _
                " us.UserID, lg.Description AS Descr" & _
                " FROM TT_EntryLog AS lg" & _
                " INNER JOIN TT_Users AS us ON us.UserID = lg.UserID" & _
                " INNER JOIN TT_Projects AS pj ON pj.ProjectID = lg.ProjectID" & _
                " INNER JOIN TT_Tasks AS ts ON ts.TaskID = lg.TaskID" & _
                " WHERE lg.UserID=?" & _
                " AND lg.EntryDate >= ? AND lg.EntryDate <= ? " & _
                " AND lg.ProjectID IN ? ORDER BY lg.EntryDate, lg.ProjectID, lg.TaskID"
                sqlCmd = Provider.GetGenericCommand(sql, New Object() {UserID, sDate, eDate, Prjids})
            End If
            SetOutput(Provider.ExecuteDataset(sqlCmd))

        End Sub

    End Class
End Namespace
