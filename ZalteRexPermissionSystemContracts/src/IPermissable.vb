''' <summary>
''' Lets an object say whether a given authenticated user owns it.
''' </summary>
Public Interface IPermissable

    Function IsOwner(ByVal queryUser As IAuthenticated) As Boolean

End Interface
