Imports System
Imports System.Collections

''' <summary>
''' Represents a collection of priorities.
''' </summary>
''' <remarks>
''' This is an important class containing a small set of objects.
''' </remarks>
Public Class PriorityCollection
    Inherits EntityCollection

    Private Class NameComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xPriority As Priority
            Dim yPriority As Priority

            xPriority = DirectCast(x, Priority)
            yPriority = DirectCast(y, Priority)

            Return xPriority.Name.CompareTo(yPriority.Name)
        End Function
    End Class

    Private Class NumberComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xPriority As Priority
            Dim yPriority As Priority

            xPriority = DirectCast(x, Priority)
            yPriority = DirectCast(y, Priority)

            Return xPriority.Number.CompareTo(yPriority.Number)
        End Function
    End Class

    ''' <summary>
    ''' The different fields to be used for sorting the collection.
    ''' </summary>
    Public Enum PriorityFields
        ''' <summary>
        ''' Name is 0, so an unset PriorityFields sorts by Name. InitValue comes last and has no
        ''' Case in Sort.
        ''' </summary>
        Name
        Number
        InitValue
    End Enum

    ''' <summary>
    ''' Searches for a priotity by number.
    ''' </summary>
    ''' <param name="priorityNumber">Priority number.</param>
    ''' <returns>Priority object if found, else Nothing.</returns>
    Public Function FindByNumber(ByVal priorityNumber As Integer) As Priority
        ' When nothing matches, the loop ends with no Return. The function then yields
        ' Nothing, the default for its return type.
        For Each prior As Priority In Me
            If prior.Number = priorityNumber Then
                Return prior
            End If
        Next
    End Function

    ''' <summary>
    ''' Searches for a priority by name.
    ''' </summary>
    ''' <param name="priorityName">The name to be searched for.</param>
    ''' <returns>Priority object if found, else Nothing.</returns>
    Public Function FindByName(ByVal priorityName As String) As Priority
        For Each prior As Priority In Me
            ' The match is exact, except that Visual Basic treats a Nothing string as equal to
            ' "". The first match is returned; otherwise the function yields Nothing by
            ' default.
            If prior.Name = priorityName Then
                Return prior
            End If
        Next
    End Function

    ''' <summary>
    ''' Sorts the ojects in the collection on the basis sort field.
    ''' </summary>
    ''' <param name="sortField">The sort field to be used.</param>
    ''' <param name="isAscending">Soring order.</param>
    ''' <remarks>
    ''' If isAscending is set to false, then the collection is sorted based in the
    ''' descending order of sort field.
    ''' Valid sort fields are Name and Number. 
    ''' </remarks>
    Public Sub Sort(ByVal sortField As PriorityFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case PriorityFields.Name
                MyBase.Sort(New NameComparer)
            Case PriorityFields.Number
                MyBase.Sort(New NumberComparer)
        End Select

        ' Reversal after the sort gives descending order. For InitValue it only reverses the
        ' current order.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub

End Class
