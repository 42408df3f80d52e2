' Two EPException types with fixed messages; the second appends the UserName of the conflicting
' user.
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports Solvetix.Core.Mapping
Imports ZalteRex.DataFacade.Operations
Imports Solvetix.Core.Metadata
Imports ZalteRex.Common
Imports Solvetix.Core
Imports Solvetix.Core.Data
Imports Solvetix.Business.Interfaces

''' <summary>
''' Exception class, used for UserService exception reporting
''' </summary>
Public Class UserServiceException
	Inherits EPException

	Public Sub New()
		MyBase.New("Error performing UserService operation")
	End Sub

End Class

Public Class UserAlreadyExistsException
	Inherits EPException

	''' <summary>
	''' failUser is read for its UserName, so it must not be Nothing.
	''' </summary>
	Public Sub New(ByVal failUser As User)
		MyBase.New("User with this user name already exists: " & failUser.UserName)
	End Sub

End Class
