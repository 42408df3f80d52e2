' Inserts one priority into DD_Priorities, with its number from Params(0) and its name from
' Params(1); the output is set to False only when the insert reports failure.
Imports Solvetix.Core.Data

Namespace MySQLStorage

Public Class sp_CreateDefaultPriorities
    Inherits SQLDataCommand
    Public Sub New()
        MyBase.New("sp_CreateDefaultPriorities")
    End Sub

    Private Sub CreateDefLists() Handles MyBase.OnExecute
        Dim sqlQuery As String = "INSERT INTO DD_Priorities(Number, Name) VALUES(?, ?)"
        If Not Provider.ExecuteNonQuery(Provider.GetGenericCommand(sqlQuery, Params(0), Params(1))) Then
            SetOutput(False)
            Return
        End If
    End Sub
End Class

End Namespace
