' Returns, for the user whose ID is in Params(0), one row per project with a security value, the
' project status and its TreatAsCompleted flag, ordered by project ID. The query is a two-part
' UNION ALL. In the first part, projects the user belongs to carry the Security value from the
' user's membership row. In the second part, every other project that has members carries the
' user's own TT_Users Security instead. Params(2) decides whether projects whose status is treated
' as completed are included.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_GetAllProjectsWithPermissions
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetAllProjectsWithPermissions")
    End Sub

    Private Sub ListProjects() Handles MyBase.OnExecute
        Dim sqlQuery As String

        ' When Params(2) is True, neither half filters on TreatAsCompleted, so completed projects
        ' are returned too. The second half cross-joins TT_Users with projects and keeps projects
        ' outside the user's memberships. DISTINCT applies to the whole row, so the per-member
        ' duplicates caused by the TT_ProjectMembers join collapse to one row per project, because
        ' the other columns depend only on the project and the one user.
        If Params(2) = True Then
            sqlQuery = _
                             "SELECT TT_Projects.ProjectID, TT_ProjectMembers.Security, TT_Projects.Status as ProjectStatus, st.TreatAsCompleted FROM TT_Projects " & _
                             "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                             "WHERE TT_ProjectMembers.UserID = ? UNION ALL " & _
                             "SELECT DISTINCT(TT_Projects.ProjectID), TT_Users.Security, TT_Projects.Status, st.TreatAsCompleted  FROM TT_Users, TT_Projects " & _
                             "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                             "WHERE TT_ProjectMembers.ProjectID NOT IN( " & _
                             "SELECT TT_Projects.ProjectID FROM TT_Projects " & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID WHERE TT_ProjectMembers.UserID = ?" & _
                             ") AND TT_Users.UserID = ?" & _
                             " ORDER BY ProjectID ASC "
        Else
            ' This is the same union with st.TreatAsCompleted = 0 added to both halves, so only
            ' projects whose status is not treated as completed appear.
            sqlQuery = _
                             "SELECT TT_Projects.ProjectID, TT_ProjectMembers.Security, TT_Projects.Status as ProjectStatus,st.TreatAsCompleted FROM TT_Projects " & _
                             "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                             "WHERE TT_ProjectMembers.UserID = ? AND st.TreatAsCompleted = 0 UNION ALL " & _
                             "SELECT DISTINCT(TT_Projects.ProjectID), TT_Users.Security, TT_Projects.Status, st.TreatAsCompleted FROM TT_Users, TT_Projects " & _
                             "INNER JOIN DD_Statuses AS st ON st.Number = TT_Projects.Status AND st.StatusType = 'Project'" & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID " & _
                             "WHERE TT_ProjectMembers.ProjectID NOT IN( " & _
                             "SELECT TT_Projects.ProjectID FROM TT_Projects " & _
                             "INNER JOIN TT_ProjectMembers ON TT_ProjectMembers.ProjectID = TT_Projects.ProjectID WHERE TT_ProjectMembers.UserID = ?" & _
                             ") AND TT_Users.UserID = ? AND st.TreatAsCompleted = 0 " & _
                             "ORDER BY ProjectID ASC "
        End If

        ' All three placeholders take the same user ID: the first half's member filter, the
        ' subquery's member filter and the TT_Users filter.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params(0), Params(0), Params(0))))

    End Sub
End Class

End Namespace
