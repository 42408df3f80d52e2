''' <summary>
''' Represneyts a collection of expenses.
''' </summary>
Public Class ExpenseCollection
    Inherits EntityCollection

    ''' <summary>
    ''' The sort fields for expense collection.
    ''' </summary>
    Public Enum ExpenseFields
        ''' <summary>
        ''' Values start at 1, so an unset ExpenseFields is 0. That matches no Case in Sort and
        ''' leaves the order unchanged.
        ''' </summary>
        EntryDate = 1
        Description = 2
        Amount = 3
    End Enum

    Private Class EntryDateComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xExpense As Expense
            Dim yExpense As Expense

            xExpense = CType(x, Expense)
            yExpense = CType(y, Expense)

            ' The enum's EntryDate sorts by ExpenseDate. An element that is not an Expense
            ' makes CType throw InvalidCastException.
            Return xExpense.ExpenseDate.CompareTo(yExpense.ExpenseDate)

        End Function
    End Class

    Private Class DescriptionComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xExpense As Expense
            Dim yExpense As Expense

            xExpense = CType(x, Expense)
            yExpense = CType(y, Expense)

            Return String.Compare(xExpense.Description, yExpense.Description)

        End Function
    End Class

    Private Class AmountComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xExpense As Expense
            Dim yExpense As Expense

            xExpense = CType(x, Expense)
            yExpense = CType(y, Expense)

            Return xExpense.Amount.CompareTo(yExpense.Amount)

        End Function
    End Class


    'Use indexer for access to the elements.
    ''' <summary>
    ''' Gets or sets an element of the collection based on the index passed. 
    ''' </summary>
    ''' <param name="index">An integer less than the number of elements in the collection.</param>
    ''' <value>An Expense relationship object to be inserted in the collection.</value>
    ''' <returns>The relationship element at the specified index.</returns>
    Default Public Overloads Property Item(ByVal index As Integer) As Expense
        Get
            ' CType throws InvalidCastException if the element at index is not an Expense. The
            ' setter only takes an Expense.
            Return CType(MyBase.Item(index), Expense)
        End Get

        Set(ByVal Value As Expense)
            MyBase.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Sorts the collection.
    ''' </summary>
    ''' <param name="sortField">The field to be used for sorting.</param>
    ''' <param name="isAscending">True if sorting is to be done in ascending order, else false.</param>
    Public Sub Sort(ByVal sortField As ExpenseFields, ByVal isAscending As Boolean)
        Select Case sortField
            Case ExpenseFields.EntryDate
                MyBase.Sort(New EntryDateComparer)
            Case ExpenseFields.Description
                MyBase.Sort(New DescriptionComparer)
            Case ExpenseFields.Amount
                MyBase.Sort(New AmountComparer)
        End Select

        ' Descending order comes from reversing after the ascending sort, so equal keys come
        ' out in the reverse of their sorted order.
        If Not isAscending Then
            MyBase.Reverse()
        End If
    End Sub
End Class
