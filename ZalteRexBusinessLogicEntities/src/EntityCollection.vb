''' <summary>
''' Base list for entities: objects removed through the domain interface are taken out of the
''' ArrayList, and FindByID scans the entries in order and returns the first whose ID equals the
''' given value, or Nothing.
''' </summary>
Public MustInherit Class EntityCollection
    Inherits ArrayList
    Implements Solvetix.Core.Interfaces.IDomainObjectList

#Region "OnObjectRemoved"

    Public Sub OnObjectRemoved(ByRef objectToRemove As Solvetix.Core.Interfaces.IDomainObject) Implements Solvetix.Core.Interfaces.IDomainObjectList.OnObjectRemoved

        Me.Remove(objectToRemove)

    End Sub

#End Region

#Region "FindByID (id As Object) As Entity"

    Public Function FindByID(ByVal id As Object) As Entity

        For Each b As Entity In Me
            If b.ID = id Then
                Return b
            End If
        Next
        Return Nothing
    End Function

#End Region

End Class
