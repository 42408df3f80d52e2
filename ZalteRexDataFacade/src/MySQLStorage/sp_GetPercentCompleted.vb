' Reads the PercentCompleted value of one task, chosen by the single TaskID parameter, through
' ExecuteScalar and returns it unconverted as an Object.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetPercentCompleted : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_GetPercentCompleted")
	End Sub

	Private Sub GetPercents() Handles MyBase.OnExecute
		Dim query As String
		query = "SELECT PercentCompleted FROM TT_Tasks WHERE TaskID = ?"
		Dim rValue as object
		rValue = Provider.ExecuteScalar(Provider.GetGenericCommand(query, Params))
		Me.SetOutput(rValue)
	End Sub

End Class
End Namespace
