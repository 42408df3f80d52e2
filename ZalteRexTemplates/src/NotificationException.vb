' Exception with a fixed notification-failure message, built on EPException, raised either on its
' own or wrapping the underlying exception as its inner exception.
Imports ZalteRex.Common

Public Class NotificationException
    Inherits EPException

    Public Sub New()
        MyBase.New("There was an error sending a notification message")
    End Sub

    Public Sub New(ByVal inner As Exception)
        MyBase.New("There was an error sending a notification message. See inner exception for details", inner)
    End Sub
End Class
