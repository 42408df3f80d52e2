' Returns the tasks of one project whose ParentID equals the second parameter, so Params is the
' project ID followed by the parent task ID.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetTasks : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetTasks")
	End Sub

	Private Sub GetTasks() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT TT_Tasks.* FROM TT_Tasks WHERE TT_Tasks.ProjectID= ? AND " + _
		"ParentID=?"
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
