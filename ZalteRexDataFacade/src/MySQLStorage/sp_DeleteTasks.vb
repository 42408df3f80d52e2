' Deletes the TT_Tasks rows whose TaskID is in the list bound to the single IN marker, and sets
' whatever ExecuteDataset returns as the output.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_DeleteTasks : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_DeleteTasks")
	End Sub

	Private Sub DeleteTaskByIDs() Handles MyBase.OnExecute
		Dim query As String
		
		query = "DELETE FROM TT_Tasks WHERE TT_Tasks.TaskID IN ?"
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
