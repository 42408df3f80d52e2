' Named SQL commands over the user tables. They list all users by display name, fetch a user by
' user name, match a login, and update per-user display options in TT_UserOps. Each binds Params
' by position to its ? placeholders when OnExecute fires.
Imports Solvetix.Core.Data
Namespace MySQLStorage
    Public Class TT_ListUsers
        Inherits Solvetix.Core.Data.SQLDataCommand
        Public Sub New()
            MyBase.New("TT_ListUsers")
        End Sub
        Private Sub ListUsers() Handles MyBase.OnExecute
            Dim cmdText As String = _
            "SELECT * FROM TT_Users ORDER BY DisplayName"
            ' No parameters are bound here, so Params plays no part.
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText)))
        End Sub
    End Class
    Public Class TT_GetUserByUserName
        Inherits SQLDataCommand
        Public Sub New()
            MyBase.New("TT_GetUserByUserName")
        End Sub
        Private Sub GetUserName() Handles MyBase.OnExecute
            Dim cmdText As String = _
            "SELECT * FROM TT_Users WHERE UserName = ?"
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
    Public Class TT_CheckUserLogin
        Inherits SQLDataCommand
        Public Sub New()
            MyBase.New("TT_CheckUserLogin")
        End Sub
        Private Sub DoLogin() Handles MyBase.OnExecute
            Dim cmdText As String = _
           "SELECT * FROM TT_Users WHERE UserName = ? AND Password = ? AND Enabled = ?"
            SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
    Public Class sp_UpdateUserOptions
        Inherits Solvetix.Core.Data.SQLDataCommand
        Public Sub New()
            MyBase.New("sp_UpdateUserOptions")
        End Sub
        Private Sub UpdateOps() Handles MyBase.OnExecute
            Dim cmdText As String = _
     "UPDATE TT_UserOps SET " & _
     "Tooltips= ? , ShowCompletePjs= ?, ShowCompletedTasks = ?,ShowWflHistory = ? " & _
     "WHERE UserID= ? "
            SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(cmdText, Params)))
        End Sub
    End Class
End Namespace
