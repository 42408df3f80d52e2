' Returns the customer table a user may see: the full list when the user may create projects,
' otherwise only the customers tied to the user's authorized project IDs.
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.PermissionSystem
Imports Solvetix.Core.Mapping

Public Class CustomerService

	Public Sub New()
	End Sub

	''' <summary>
	''' Resolved from MapperRegistry by the CustomerDetails type on each access.
	''' </summary>
	Public Shared ReadOnly Property CustomerMapper() As DACCustDetails
		Get
			Return CType(MapperRegistry.GetMapper(GetType(CustomerDetails)), DACCustDetails)
		End Get
	End Property

	Public Shared Function RequestList(ByVal loggedUser As User) As DataTable
		If PermissionService.CanCreateRight(loggedUser, ZalteRex.PermissionSystem.ObjectTypeEnum.Project) Then
			Return CustomerMapper.RequestFullList()
		Else
			Dim projectIDs As Integer() = PermissionService.GetAuthorizedProjectList(loggedUser)
			Return CustomerMapper.RequestAllowedList(projectIDs)
		End If
	End Function

End Class
