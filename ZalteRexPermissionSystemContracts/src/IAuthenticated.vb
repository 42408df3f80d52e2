''' <summary>
''' Gives an authenticated caller a read-only permission set for security checks.
''' </summary>
Public Interface IAuthenticated

    ReadOnly Property PermissionSet() As PermissionSet

End Interface
