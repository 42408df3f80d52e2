' Counts TT_ProjectMembers rows with a given RoleID across all projects; COUNT gives 0 when none
' match. The command is registered under the name sp_GetProjectMembersCountByRole.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetProjectMembersByRole : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetProjectMembersCountByRole")
	End Sub

	Private Sub GetCount() Handles MyBase.OnExecute
		Dim query As String
		
		query = "SELECT COUNT(UserID) AS cnt FROM TT_ProjectMembers WHERE RoleID=?"
		
		Me.SetOutput( Provider.ExecuteScalar(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
