' Holds three commands: one lists a project's payments from TT_Payments, one overwrites the stored
' mail settings in TT_Options, and one reads all of TT_Options back. Each passes Params straight
' to the provider as query parameters.
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities


Namespace MySQLStorage

#Region " Commands "

'''	<summary>
'''	Retrieves all payments of a project.
'''	<b>Params:</b>
'''		<i>0</i> [Integer]: the project ID
''' <b>Returns: </b> The payments as a dataset.
'''	</summary>
Public Class sp_GetProjectPayments

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetProjectPayments")
    End Sub

    Private Sub GetList() Handles MyBase.OnExecute
        Dim Query As String = "SELECT * FROM TT_Payments WHERE ProjectID=?"
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

Public Class sp_UpdateOptions

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_UpdateOptions")
    End Sub

    Private Sub UpdateOptions() Handles MyBase.OnExecute
        ' With no WHERE clause, every row of TT_Options gets the five values, taken from Params in
        ' the listed column order.
        Dim Query As String = "UPDATE TT_Options SET EmailServer=?, EmailAccount=?, EmailPassword=?, FromName=?, FromAddress=?"
        ' The provider's result is not passed to SetOutput.
        Provider.ExecuteNonQuery(Provider.GetGenericCommand(Query, CType(Params, Object())))
    End Sub

End Class

'''	<summary>
'''	returns Options
'''	<b>Params:</b>
'''	</summary>
Public Class sp_GetOptions

    Inherits SQLDataCommand

    Public Sub New()
        MyBase.New("sp_GetOptions")
    End Sub

    Private Sub GetOptions() Handles MyBase.OnExecute
        Dim Query As String = "SELECT * FROM TT_Options"
        ' The query has no placeholders, so any Params passed through are unused by the SQL.
        SetOutput(Provider.ExecuteDataset(Provider.GetGenericCommand(Query, CType(Params, Object()))))
    End Sub

End Class

#End Region

End Namespace
