Imports ZalteRex.BusinessLogic.Entities
Namespace Global.ZalteRex.BusinessLogic
    Namespace Entities
        ''' <summary>
        ''' Represents a collection of notifications.
        ''' </summary>
        ''' <remarks>
        ''' A notification collection represents a set of notifications
        ''' to be delivered / sent to the individual users on the system.
        ''' </remarks>
        Public Class NotificationCollection
            Inherits EntityCollection
        End Class
    End Namespace
End Namespace
