' Links one user to one task by inserting a TT_TaskAssignee row, with Params supplying TaskID then
' UserID in the order of the two markers.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_AddTaskAssignee : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_AddTaskAssignee")
	End Sub

	Private Sub AddAssignee() Handles MyBase.OnExecute
		Dim query As String
		
		query = "INSERT INTO TT_TaskAssignee(TaskID, UserID) VALUES(?, ?)"
		
		Me.SetOutput( Provider.ExecuteNonQuery(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
