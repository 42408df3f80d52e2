' Returns only the projects the user in Params(0) is a member of, sorted by project name. Each row
' carries that membership's Security, the user ID, the project status and its TreatAsCompleted
' flag. Unlike sp_GetAllProjectsWithPermissions, projects without the user's membership are not
' returned.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_GetProjectsWithPermissions
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetProjectsWithPermissions")
    End Sub

    Private Sub ListProjects() Handles MyBase.OnExecute
        Dim sqlQuery As String

        ' If Params(1) is True, completed projects are kept. Otherwise the TreatAsCompleted = 0
        ' condition leaves only projects whose status is not treated as completed.
        If Params(1) = True Then
            sqlQuery = _
                "SELECT TT_Projects.ProjectID, TT_ProjectMembers.Security, TT_ProjectMembers.UserID, " & _
                        "TT_Projects.Status AS ProjectStatus, st.TreatAsCompleted FROM TT_Projects	" & _
                        "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                        "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                        "WHERE TT_ProjectMembers.UserID = ? " & _
                        "ORDER BY TT_Projects.Name ASC"
        Else
            sqlQuery = _
                "SELECT TT_Projects.ProjectID, TT_ProjectMembers.Security, TT_ProjectMembers.UserID, " & _
                        "TT_Projects.Status AS ProjectStatus, st.TreatAsCompleted  FROM TT_Projects	" & _
                        "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                        "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                        "WHERE TT_ProjectMembers.UserID = ? AND st.TreatAsCompleted = 0 " & _
                        "ORDER BY TT_Projects.Name ASC"
        End If

        ' Only Params(0) is bound, wrapped in a new array, because the query has one placeholder
        ' while Params also holds the flag read above.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, New Object() {Params(0)})))

    End Sub
End Class

End Namespace
