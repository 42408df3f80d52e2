Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

'''	<summary>
'''	Retrieves all expenses of a project.
'''	<b>Params:</b>
'''		<i>0</i> [Integer]: the project ID
''' <b>Returns: </b> The expenses as a dataset.
'''	</summary>
Public Class sp_GetProjectExpenses

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetProjectExpenses")
    End Sub

    ''' <summary>
    ''' Params holds only the project ID. A project without expenses gives no rows.
    ''' </summary>
    Private Sub GetList() Handles MyBase.OnExecute
        Dim Query As String = "SELECT * FROM TT_Expenses WHERE ProjectID=?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

#End Region

End Namespace
