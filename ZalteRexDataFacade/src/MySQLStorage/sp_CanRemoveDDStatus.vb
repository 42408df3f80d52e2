' Storage command that decides whether a status can still be removed, by counting the records that
' use it. When the command runs, the second parameter chooses which table and task type to count.
' The whole parameter array goes to the query for its two placeholders. The output is True only
' when that count is zero.
Imports Solvetix.Core.Data
Imports Solvetix.QueryBuilder
Imports ZalteRex.BusinessLogic.Entities

Namespace MySQLStorage
	
    Public Class sp_CanRemoveDDStatus : Inherits SQLDataCommand

        Public Sub New()
            MyBase.New("sp_CanRemoveDDStatus")
        End Sub

        Private Sub Exec() Handles MyBase.OnExecute

            ' TT_Tasks holds several kinds, told apart by TaskType: tasks are type 1, bugs type 2
            ' and requests type 3. Projects are counted in TT_Projects instead.
            Select Case Params(1)
                Case Status.StatusFields.bug.ToString
                    SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks b, DD_Statuses st WHERE b.Status =st.Number AND st.StatusName LIKE ? AND st.StatusType = ? AND b.TaskType = 2", Params)) = 0)
                Case Status.StatusFields.project.ToString
                    SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Projects p, DD_Statuses st WHERE p.Status = st.Number AND st.StatusName LIKE ? AND st.StatusType = ?", Params)) = 0)
                Case Status.StatusFields.request.ToString
                    SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks r, DD_Statuses st WHERE r.Status =st.Number AND st.StatusName LIKE ? AND st.StatusType = ? AND r.TaskType = 3", Params)) = 0)
                Case Status.StatusFields.task.ToString
                    SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand("SELECT COUNT(*) FROM TT_Tasks t, DD_Statuses st WHERE t.Status =st.Number AND st.StatusName LIKE ? AND st.StatusType = ? AND t.TaskType = 1", Params)) = 0)
                ' Any other kind has no table to check, so it is reported as removable.
                Case Else
                    SetOutput(True)
            End Select
        End Sub
    End Class


End Namespace
