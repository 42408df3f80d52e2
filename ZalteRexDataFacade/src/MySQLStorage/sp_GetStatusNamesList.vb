' Lists the statuses of one StatusType sorted by name. Each row gives the status Number, which
' task rows store in Status, and its TreatAsCompleted flag, which the completion filters read.
Imports System
Imports Solvetix.Core.Data

Namespace MySQLStorage
Public Class sp_GetStatusNamesList : Inherits SQLDataCommand
	Public Sub New()
		MyBase.New("sp_GetStatusNamesList")
	End Sub

	Private Sub GetData() Handles MyBase.OnExecute
		Dim query As String
		query = "SELECT StatusName, Number, TreatAsCompleted " +
				" FROM DD_Statuses" + " WHERE StatusType=?" +
				" ORDER BY StatusName"
		Me.SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(query, Params)) )
	End Sub
End Class
End Namespace
