' Returns every project's ID with four counts from correlated subqueries: bugs, requests, tasks
' and message-board posts belonging to that project. There is no filter, so all projects are
' listed, and a project with no items of a kind gets 0 for that count.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_GetProjectEntities
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetProjectEntities")
    End Sub

    Private Sub GetProjEnt() Handles MyBase.OnExecute
        Dim sqlQuery As String
        sqlQuery = " SELECT ProjectID,  (SELECT COUNT(*) FROM TT_Bugs WHERE TT_Bugs.ProjectID = TT_Projects.ProjectID) AS bugcnt, " & _
                        "(SELECT COUNT(*) FROM TT_Requests WHERE TT_Requests.ProjectID = TT_Projects.ProjectID) AS reqcnt, " & _
                        "(SELECT COUNT(*) FROM TT_Tasks WHERE TT_Tasks.ProjectID = TT_Projects.ProjectID) AS taskcnt, " & _
                        "(SELECT COUNT(*) FROM TT_MessageBoard WHERE TT_MessageBoard.ProjectID = TT_Projects.ProjectID) AS messcnt FROM TT_Projects"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params)))
    End Sub

End Class

End Namespace
