' A named command that runs the SQL text passed as its first parameter as a non-query and hands
' the provider's result to SetOutput.
Imports Solvetix.Core.Data
Namespace MySQLStorage
    Public Class sp_ExecuteNonQuery
        Inherits Solvetix.Core.Data.SQLDataCommand
        Public Sub New()
            MyBase.New("sp_ExecuteNonQuery")
        End Sub
        Private Sub ExecSQL() Handles MyBase.OnExecute
            Dim cmd As String = CType(Params(0), String)
            SetOutput(Provider.ExecuteNonQuery(Provider.GetGenericCommand(cmd)))
        End Sub
    End Class
End Namespace
