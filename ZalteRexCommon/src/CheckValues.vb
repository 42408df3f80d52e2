''' <summary>
''' A single shared Link object relays change notifications: a caller passes an initiator and the
''' old and new values to OnChanged, which raises Changed with the initiator as sender and both
''' values wrapped in ChangedEventArgs. Notifiers and subscribers reach the same object through
''' Instance, so a handler sees every notification raised anywhere in the process.
''' </summary>
Public Class Link

#Region "Singleton pattern"
    Protected Sub New()
    End Sub

    Private Shared _instance As Link
    Private Shared ReadOnly _instanceLock As New Object()
    Public Shared ReadOnly Property Instance() As Link
        Get
            ' The lock keeps concurrent first callers from each building their own Link and
            ' splitting the subscribers between separate objects.
            SyncLock _instanceLock
                If (_instance Is Nothing) Then
                    _instance = New Link()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property
#End Region

#Region "Events"
    Public Event Changed As ChangedEventHandler
    Public Sub OnChanged(ByVal initiator As Object, ByVal oldObject As Object, ByVal newObject As Object)
        RaiseEvent Changed(initiator, New ChangedEventArgs(oldObject, newObject))
    End Sub
#End Region
End Class

Public Class ChangedEventArgs
    Inherits EventArgs

#Region "Members"
    Private _oldObject As Object = Nothing
    Private _newObject As Object = Nothing
#End Region

    Public ReadOnly Property OldObject() As Object
        Get
            Return _oldObject
        End Get
    End Property

    Public ReadOnly Property NewObject() As Object
        Get
            Return _newObject
        End Get
    End Property

    Public Sub New(ByVal oldObject As Object, ByVal newObject As Object)
        _oldObject = oldObject
        _newObject = newObject
    End Sub
End Class
