' Reports permission-set failures as an EPException whose message always begins with the same
' fixed permission-set text, optionally wrapping the cause.
Imports ZalteRex.Common

Public Class PermissionException
    Inherits EPException
    Sub New()
        MyBase.New("Error in permission set")
    End Sub
    Sub New(ByVal message As String)
        MyBase.New("Error in permission set: " + message)
    End Sub
    Sub New(ByVal inner As Exception)
        MyBase.New("Error in permission set", inner)
    End Sub
End Class
