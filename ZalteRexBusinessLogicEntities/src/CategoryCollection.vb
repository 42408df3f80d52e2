Imports System
Imports System.Collections

''' <summary>
''' Represents a collection of categories.
''' </summary>
Public Class CategoryCollection
    Inherits EntityCollection

    Private Class NameComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xCategory As Category
            Dim yCategory As Category

            xCategory = DirectCast(x, Category)
            yCategory = DirectCast(y, Category)

            Return xCategory.Name.CompareTo(yCategory.Name)
        End Function
    End Class

    Private Class AbbreviationComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xCategory As Category
            Dim yCategory As Category

            xCategory = DirectCast(x, Category)
            yCategory = DirectCast(y, Category)

            Return xCategory.Abbreviation.CompareTo(yCategory.Abbreviation)
        End Function
    End Class

    Private Class DurationComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim xCategory As Category
            Dim yCategory As Category

            xCategory = DirectCast(x, Category)
            yCategory = DirectCast(y, Category)

            ' Orders by EstDuration, which the enum calls Duration.
            Return xCategory.EstDuration.CompareTo(yCategory.EstDuration)
        End Function
    End Class

    ''' <summary>
    ''' The different fields to be sorted upon.
    ''' </summary>
    Public Enum CategoryFields
        ''' <summary>
        ''' Abbreviation is 0, so an unset CategoryFields sorts by Abbreviation. InitValue has
        ''' no Case in Sort and leaves the order unchanged.
        ''' </summary>
        Abbreviation
        Duration
        InitValue
        Name
    End Enum

    ''' <summary>
    ''' Searches for a category by its id.
    ''' </summary>
    ''' <param name="aiID">The id to be searched for.</param>
    ''' <returns>A Category object if found, else Nothing.</returns>
    Public Function FindCategoryByID(ByVal aiID As Integer) As Category

        ' Returns the first category with this id, or Nothing if none matches.
        For Each catObject As Category In Me
            If catObject.CategoryID = aiID Then
                Return catObject
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Sorts the ojects in the collection on the basis sort field.
    ''' </summary>
    ''' <param name="sortField">The sort field to be used.</param>
    ''' <param name="isAscending">Sorting order.</param>
    ''' <remarks>
    ''' If isAscending is set to false, then the collection is sorted based in the
    ''' descending order of sort field.
    ''' Valid sort fields are Name, Abbreviation and Duration.
    ''' </remarks>
    Public Sub Sort(ByVal sortField As CategoryFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case CategoryFields.Name
                MyBase.Sort(New NameComparer)
            Case CategoryFields.Abbreviation
                MyBase.Sort(New AbbreviationComparer)
            Case CategoryFields.Duration
                MyBase.Sort(New DurationComparer)
        End Select

        ' Descending order comes from reversing the ascending sort. For InitValue, only the
        ' existing order is reversed.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub

    ''' <summary>
    ''' Returns a category object by searching for particular cut name.
    ''' </summary>
    ''' <param name="astrAbbr">The cut name to be searched for.</param>
    ''' <returns>Category if found, else Nothing.</returns>
    Public Function GetCatergoryByAbbr(ByVal astrAbbr As String) As Category

        For Each catObject As Category In Me

            ' This is an exact match on Abbreviation, and the first match is returned. In
            ' Visual Basic a Nothing string equals "", so a Nothing argument finds a category
            ' with an empty abbreviation.
            If catObject.Abbreviation = astrAbbr Then
                Return catObject
            End If

        Next

        Return Nothing

    End Function
End Class
