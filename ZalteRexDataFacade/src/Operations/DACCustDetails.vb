' A mapper for customer records in TT_CustomerDetails whose delete and update also act on the
' customer's users in TT_Users. Deleting removes those users before the customer row. Updating
' copies the customer's Status into each user's Enabled flag and saves the users before the
' customer. The list queries return whole tables ordered by company name.
Imports System.Runtime.InteropServices.Marshal
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core
Namespace Operations
    Public Class DACCustDetails
        Inherits Solvetix.Core.Mapping.MapperBase
        Private Shared storage As StorageProxy = StorageProxy.Storage
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.CustomerDetailsCollection"
            End Get
        End Property
        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.CustomerDetails"
            End Get
        End Property
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "CustomerID"
            End Get
        End Property
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_CustomerDetails"
            End Get
        End Property
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(CustomerDetails)
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing when sp_GetCustDetails finds no row; otherwise only the first row is
        ''' mapped.
        ''' </summary>
        Public Function GetCustomerDetails(ByVal userID As Integer) As CustomerDetails
            Dim result As DataSet = storage.ExecuteCommand("sp_GetCustDetails", userID)
            If result.Tables(0).Rows.Count = 0 Then Return Nothing
            Return Me.CreateObject(result.Tables(0).Rows(0))
        End Function
        Public Overrides Function Delete(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            ' The ID is converted to Integer before it is placed into the SQL text, and the users
            ' go before the customer row.
            Dim comID As Integer = CType(domainObj.ID, Integer)
            storage.ExecuteCommand("TextCommand", "DELETE FROM TT_Users WHERE CustomerID = " & comID, New Object() {})
            Return MyBase.Delete(domainObj)
        End Function
        Public Overrides Function Update(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            Dim cust As CustomerDetails = CType(domainObj, CustomerDetails)
            ' Each user is saved through the mapper registered for User. An exception there stops
            ' before the customer row is written, while a False result is ignored.
            For Each usr As User In cust.Users
                usr.Enabled = cust.Status
                Dim dacUsers As Solvetix.Core.Mapping.MapperBase = Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(User))
                dacUsers.Update(usr)
            Next
            Return MyBase.Update(domainObj)
        End Function
        Public Overrides Function Insert(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            Dim cust As CustomerDetails = CType(domainObj, CustomerDetails)
            Return MyBase.Insert(domainObj)
        End Function
        ''' <summary>
        ''' Every customer, ordered by CompanyName, from the first result table.
        ''' </summary>
        Public Overrides Function RequestFullList() As DataTable
            Dim result As DataSet = storage.ExecuteCommand("TextCommand", _
            "SELECT * FROM TT_CustomerDetails ORDER BY CompanyName", New Object() {})
            Return result.Tables(0)
        End Function

        Public Function RequestAllowedList(ByVal allowedProjects() As Integer) As DataTable
            ' Customers that own at least one of the given projects; the whole array is passed as
            ' the single value bound to IN ?.
            Dim result As DataSet = storage.ExecuteCommand("TextCommand", _
            "SELECT cd.* FROM TT_CustomerDetails cd WHERE cd.CustomerID IN " & _
                        "(SELECT DISTINCT p.CustomerID FROM TT_Projects p WHERE p.ProjectID IN ?) ORDER BY cd.CompanyName", New Object() {allowedProjects})
            Return result.Tables(0)
        End Function

    End Class

End Namespace
