Namespace Entities

    ''' <summary>
    ''' List of report generator objects (For Each, Add, Contains, Sort, Reverse come from ArrayList).
    ''' </summary>
    Public Class EntityCollection
        Inherits ArrayList
        Implements Solvetix.Core.Interfaces.IDomainObjectList

        Public Sub OnObjectRemoved(ByRef objectToRemove As Solvetix.Core.Interfaces.IDomainObject) Implements Solvetix.Core.Interfaces.IDomainObjectList.OnObjectRemoved
            Me.Remove(objectToRemove)
        End Sub

    End Class

End Namespace
