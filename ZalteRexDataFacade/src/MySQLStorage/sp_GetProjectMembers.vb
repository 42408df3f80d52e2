' Lists the members of the project whose ID is bound to the single placeholder. Each row has the
' member's user fields, the membership's Security and RoleID, and the role name. The inner join to
' TT_Roles leaves out any membership whose RoleID has no matching role row.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_GetProjectMembers
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetProjectMembers")
    End Sub

    Private Sub GetMembers() Handles MyBase.OnExecute
        Dim sqlQuery As String = "SELECT us.UserID, us.DisplayName, us.Password, us.UserName, us.Email, us.Enabled, " & _
                            "pm.Security, us.HourlyRate, pm.ProjectID, pm.RoleID, rl.Name AS RoleName  FROM TT_Users AS us " & _
                            "INNER JOIN TT_ProjectMembers AS pm ON pm.UserID=us.UserID " & _
                            "INNER JOIN TT_Roles AS rl ON pm.RoleID = rl.RoleID " & _
                            "WHERE ProjectID = ?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params)))
    End Sub

End Class

End Namespace
