' Sets one project's bug and request category IDs in a single UPDATE. Params are bound in order:
' bug category, request category, project ID. The output is the ExecuteNonQuery result.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_UpdateCategoriesForBugsAndReqs
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_UpdateCategoriesForBugsAndReqs")
    End Sub

    Private Sub UpdateCategs() Handles MyBase.OnExecute
        Dim sqlQuery As String = "UPDATE TT_Projects SET BugCategoryID = ?, ReqCategoryID = ? WHERE ProjectID = ?"
        SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(sqlQuery, Params)))
    End Sub
End Class

End Namespace
