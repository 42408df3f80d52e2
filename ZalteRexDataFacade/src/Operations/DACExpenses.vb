' Maps Expense entities to the TT_Expenses table with ExpID as key, and loads all expenses of one
' project. GetProjectExpenses runs a stored procedure through the shared storage proxy and turns
' each returned row into an Expense through CreateObject.
Imports System.Activator
Imports ZalteRex.BusinessLogic.Entities

Namespace Operations
Public Class DACExpenses
	Inherits Solvetix.Core.Mapping.MapperBase


#Region " Generated code "
	''' <summary>
	''' Shared and read once, so every instance of this mapper uses the same proxy object.
	''' </summary>
	Private Shared ReadOnly storage As StorageProxy  = StorageProxy.Storage
    Public Overrides ReadOnly Property PersistentCollectionType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.ExpenseCollection"
        End Get
    End Property

    Public Overrides ReadOnly Property PersistentType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.Expense"
        End Get
    End Property

    Public Overrides ReadOnly Property PKName() As String
        Get
            Return "ExpID"
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TT_Expenses"
        End Get
    End Property
    Public Overrides ReadOnly Property DomainObjectType() As System.Type
        Get
            Return GetType(ZalteRex.BusinessLogic.Entities.Expense)
        End Get
    End Property

#End Region

	Public Function GetProjectExpenses(ByVal projID As Integer) As ExpenseCollection
        Dim exc As Expense
        Dim excCollxn As New ExpenseCollection
		Dim ds As DataSet
        ' The result must be a DataSet, or DirectCast throws InvalidCastException.
        ds = DirectCast(storage.ExecuteCommand("sp_GetProjectExpenses", projID), DataSet)
		' Only the first result table is read; when it has no rows an empty collection is
		' returned.
		For Each MilestoneRow As DataRow In ds.Tables(0).Rows
            exc = DirectCast(CreateObject(MilestoneRow), Expense)
            excCollxn.Add(exc)
        Next
		Return excCollxn
	End Function

End Class
End Namespace
