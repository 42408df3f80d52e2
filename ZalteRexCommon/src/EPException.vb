''' <summary>
''' Exception types that only pass a message, and optionally an inner exception, on to
''' System.Exception; because ServiceException derives from EPException, a handler catching
''' EPException also catches it.
''' </summary>
Public Class EPException
    Inherits System.Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub
End Class
    Public Class ServiceException
        Inherits EPException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class
