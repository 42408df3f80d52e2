' Returns all bug types from DD_BugTypes as Number and Name, unfiltered, and sets that dataset as
' the command's output.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_GetProjectBugTypes
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_GetProjectBugTypes")
    End Sub

    Private Sub GetBTypes() Handles MyBase.OnExecute
        Dim sqlQuery As String = "SELECT Number AS Number, Name AS Name FROM DD_BugTypes "
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(sqlQuery, Params)))
    End Sub
End Class

End Namespace
