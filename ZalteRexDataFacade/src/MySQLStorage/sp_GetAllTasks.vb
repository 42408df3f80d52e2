' Lists every task with its project name and task-status name added as ProjectTitle and
' StatusName.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetAllTasks : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetAllTasks")
	End Sub

	Private Sub GetAT() Handles MyBase.OnExecute
		Dim query As String
		
		' The inner joins drop any task whose ProjectID or Status has no matching row, and
		' StatusType='Task' keeps the lookup to task statuses because DD_Statuses holds several
		' types.
		query = "SELECT TT_Tasks.*, TT_Projects.Name as ProjectTitle, DD_Statuses.StatusName as StatusName " +
		"FROM TT_Tasks INNER Join TT_Projects ON TT_Tasks.ProjectID=TT_Projects.ProjectID INNER Join	DD_Statuses	ON (DD_Statuses.Number=TT_Tasks.Status AND DD_Statuses.StatusType='Task')"
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
