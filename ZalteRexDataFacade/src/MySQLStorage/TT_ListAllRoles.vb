' Returns every row and column of TT_Roles as a dataset whenever the base command raises
' OnExecute, with no filter applied.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class TT_ListAllRoles : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("TT_ListAllRoles")
	End Sub

	Private Sub ListRoles() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT * FROM TT_Roles"
		
		Me.SetOutput( Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
