' Lists projects from vwProjects whose IDs are in the list in Params(0): ID, title, status name
' and number, due date and percent completed, plus empty AssignedTo, Type and Category columns.
' Rows are ordered by project name.
Imports Solvetix.Core.Data
Namespace MySQLStorage

Public Class sp_TGGetProjects
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_TGGetProjects")
    End Sub

    Private Sub GetData() Handles MyBase.OnExecute
        Dim sqlQuery As String = "SELECT pj.ProjectID as ID, pj.Name as Title, '' As AssignedTo, '' as Type, '' as Category, " & _
                      "pj.StatusName as Status, pj.Status as StatusNumber, pj.EstCompletionDate as DueDate, " & _
                      "pj.PercentCompleted As PercentCompleted FROM vwProjects pj WHERE pj.ProjectID IN ? "
        ' When Params(1) is False, projects with Status 2 are excluded. The condition is appended
        ' before GROUP BY so that it stays inside the WHERE clause.
        If Params(1) = False Then
            sqlQuery &= "AND pj.Status <> 2 "
        End If
        sqlQuery &= "GROUP BY pj.ProjectID, pj.Name, pj.StatusName, pj.Status, pj.EstCompletionDate, pj.PercentCompleted ORDER BY pj.Name "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params(0))))
    End Sub
End Class

End Namespace
