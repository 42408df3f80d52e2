' Counts TT_Users rows whose RoleID matches the single parameter, returning 0 when no user has
' that role.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetUserCountByRole : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetUserCountByRole")
	End Sub

	Private Sub GetCount() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT COUNT(UserID) AS cnt FROM TT_Users WHERE RoleID=?"
		
		Me.SetOutput( Provider.ExecuteScalar(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
