' Exception for failed project service operations, with a fixed message and, through the second
' constructor, the exception that caused it.
Imports ZalteRex.Common

Public Class ProjectServiceException
    Inherits EPException

    Public Sub New()
        MyBase.New("Error performing ProjectService operation")
    End Sub

    Public Sub New(ByVal inner As Exception)
        MyBase.New("Error performing ProjectService operation", inner)
    End Sub

End Class
