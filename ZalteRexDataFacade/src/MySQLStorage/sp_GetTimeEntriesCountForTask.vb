' Counts the TT_EntryLog rows recorded against one task and returns the number as an Object; a
' task without entries gives 0 rather than no row.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetTimeEntriesCountForTask : Inherits SQLDataCommand

	Public Sub New()
		MyBase.New("sp_GetTimeEntriesCountForTask")
	End Sub

	Private Sub GetTimeEntriesCountForTask() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT COUNT(EntryLogID) AS TaskNum FROM TT_EntryLog WHERE TaskID= ? "

		Dim rValue as object
		rValue = Provider.ExecuteScalar(Provider.GetGenericCommand(query, Params))
		
		Me.SetOutput(rValue)
	End Sub
End Class
End Namespace
