Imports System
Imports System.Collections

''' <summary>
''' Represents a collection of roles.
''' </summary>
Public Class RoleCollection
    Inherits EntityCollection

    ''' <summary>
    ''' The fields which can be used as the sort key.
    ''' </summary>
    Public Enum RolesFields
        ''' <summary>
        ''' InitValue is 0, the default of an unset RolesFields, and Sort leaves the order
        ''' unchanged for it.
        ''' </summary>
        InitValue
        RoleID
        Name
    End Enum

    Private Class RoleIDComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xRole As Role
            Dim yRole As Role

            xRole = DirectCast(x, Role)
            yRole = DirectCast(y, Role)

            ' A Nothing element or an element that is not a Role makes the cast or the
            ' property access throw.
            Return xRole.RoleID.CompareTo(yRole.RoleID)
        End Function
    End Class

    Private Class NameComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xRole As Role
            Dim yRole As Role

            xRole = DirectCast(x, Role)
            yRole = DirectCast(y, Role)

            Return xRole.Name.CompareTo(yRole.Name)
        End Function
    End Class

    ''' <summary>
    ''' Sorts the ojects in the collection on the basis sort field.
    ''' </summary>
    ''' <param name="sortField">The sort field to be used.</param>
    ''' <param name="isAscending">Soring order.</param>
    ''' <remarks>
    ''' If isAscending is set to false, then the collection is sorted based in the
    ''' descending order of sort field.
    ''' Valid sort fields are RoleID and Name
    ''' </remarks>
    Public Sub Sort(ByVal sortField As RolesFields, _
        ByVal isAscending As Boolean)
        Select Case sortField
            Case RolesFields.RoleID
                MyBase.Sort(New RoleIDComparer)
            Case RolesFields.Name
                MyBase.Sort(New NameComparer)
        End Select

        ' Descending order comes from reversing the ascending sort. For InitValue, a
        ' descending call just reverses the current order.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub
End Class
