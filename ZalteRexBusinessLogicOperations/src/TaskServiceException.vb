' Signals a failed task service operation through a parameterless constructor with a fixed
' message.
Imports ZalteRex.Common
Imports Solvetix.Business
Imports System.Resources
Public Class TaskServiceException
    Inherits EPException

    Public Sub New()
        MyBase.New("Error performing TaskService operation")
    End Sub

End Class
