' Four named SQL commands that read the TT_Workflow table. Each runs when its OnExecute event
' fires. Each binds the caller's Params to the ? placeholders in order and passes the provider's
' result to SetOutput.
Imports Solvetix.Core.Data
Namespace MySQLStorage
    Public Class sp_GetWorkflowHistory
        Inherits Solvetix.Core.Data.SQLDataCommand
        Public Sub New()
            MyBase.New("sp_GetWorkflowHistory")

        End Sub
        Private Sub GetWflHistory() Handles MyBase.OnExecute
            Dim cmdText As String = _
 "SELECT * FROM TT_Workflow WHERE ObjectID=? AND ObjectType= ?"
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
    Public Class sp_GetWflHistoryForObject
        Inherits SQLDataCommand
        Public Sub New()
            MyBase.New("sp_GetWflHistoryForObject")
        End Sub
        Private Sub GetWflHistory() Handles MyBase.OnExecute
            Dim cmdText As String = _
            "SELECT TT_Workflow.*, TT_Users.DisplayName AS DisplayName FROM TT_Workflow INNER JOIN TT_Users ON " & _
            "TT_Workflow.UserID = TT_Users.UserID WHERE TT_Workflow.ObjectID = ? AND TT_Workflow.ObjectType = ? "
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
    Public Class sp_GetObjectOwnerID
        Inherits SQLDataCommand
        Public Sub New()
            MyBase.New("sp_GetObjectOwnerID")
        End Sub
        Private Sub GetOwnerID() Handles MyBase.OnExecute
            Dim cmdText As String = _
            "SELECT UserID FROM TT_Workflow WHERE ObjectID= ?  AND ObjectType= ? AND Action= 1 "
            SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
    Public Class sp_GetCreationDate
        Inherits SQLDataCommand
        Public Sub New()
            MyBase.New("sp_GetCreationDate")
        End Sub

        Private Sub GetCreationDate() Handles MyBase.OnExecute
            Dim cmdText As String = _
            "SELECT EntryDate AS CreationDate FROM TT_Workflow WHERE (Action = 1) AND (ObjectID = ?) AND (ObjectType = 3)"
            SetOutput(Provider.ExecuteScalar(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
End Namespace
