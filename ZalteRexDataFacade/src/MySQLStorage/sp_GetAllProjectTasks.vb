' Returns all columns of every task in one project, with the project ID as the only parameter;
' unlike sp_GetProjectTasks, child tasks are included.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetAllProjectTasks : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetAllProjectTasks")
	End Sub

	Private Sub GetAllProjectTasks() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT	* FROM TT_Tasks WHERE ProjectID = ? "
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
