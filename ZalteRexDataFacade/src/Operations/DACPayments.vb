' Maps Payment entities to the TT_Payments table with PayID as key, and loads all payments of one
' project. GetProjectPayments runs a stored procedure through the shared storage proxy and turns
' each row of the first result table into a Payment in a new collection.
Imports System.Activator
Imports ZalteRex.BusinessLogic.Entities

Namespace Operations
Public Class DACPayments
	Inherits Solvetix.Core.Mapping.MapperBase

#Region " Generated code "
	Private Shared ReadOnly storage As StorageProxy  = StorageProxy.Storage

    Public Overrides ReadOnly Property PersistentCollectionType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.PaymentCollection"
        End Get
    End Property

    Public Overrides ReadOnly Property PersistentType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.Payment"
        End Get
    End Property

    Public Overrides ReadOnly Property PKName() As String
        Get
            Return "PayID"
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TT_Payments"
        End Get
    End Property
    Public Overrides ReadOnly Property DomainObjectType() As System.Type
        Get
            Return GetType(Payment)
        End Get
    End Property

#End Region

	Public Function GetProjectPayments(ByVal projID As Integer) As PaymentCollection
        Dim exc As Payment
        Dim excCollxn As New PaymentCollection
		Dim ds As DataSet
        ' The result must be a DataSet, or DirectCast throws InvalidCastException. A project with
        ' no rows yields an empty collection.
        ds = DirectCast(storage.ExecuteCommand("sp_GetProjectPayments", projID), DataSet)
		For Each MilestoneRow As DataRow In ds.Tables(0).Rows
            exc = DirectCast(CreateObject(MilestoneRow), Payment)
            excCollxn.Add(exc)
        Next
		Return excCollxn
	End Function

End Class
End Namespace
