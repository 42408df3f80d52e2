' Returns the top-level tasks of one project, meaning those with ParentID 0; sp_GetTasks called
' with a second parameter of 0 gives the same rows.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetProjectTasks : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetProjectTasks")
	End Sub

	Private Sub GetTasks() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT TT_Tasks.* FROM TT_Tasks WHERE TT_Tasks.ProjectID=? AND TT_Tasks.ParentID=0"
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
