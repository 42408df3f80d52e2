''' <summary>
''' Represents a collection of payments.
''' </summary>
Public Class PaymentCollection
    Inherits EntityCollection

    ''' <summary>
    ''' Sort fields for a Payment collection.
    ''' </summary>
    Public Enum PaymentFields
        ''' <summary>
        ''' Values start at 1, so an unset PaymentFields is 0. That matches no Case in Sort and
        ''' leaves the order unchanged.
        ''' </summary>
        EntryDate = 1
        Description = 2
        Amount = 3
    End Enum

    Private Class EntryDateComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xPayment As Payment
            Dim yPayment As Payment

            xPayment = CType(x, Payment)
            yPayment = CType(y, Payment)

            ' The enum's EntryDate sorts by PaymentDate. An element that is not a Payment
            ' makes CType throw.
            Return xPayment.PaymentDate.CompareTo(yPayment.PaymentDate)

        End Function
    End Class

    Private Class DescriptionComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xPayment As Payment
            Dim yPayment As Payment

            xPayment = CType(x, Payment)
            yPayment = CType(y, Payment)

            Return String.Compare(xPayment.Description, yPayment.Description)

        End Function
    End Class

    Private Class AmountComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim xPayment As Payment
            Dim yPayment As Payment

            xPayment = CType(x, Payment)
            yPayment = CType(y, Payment)

            Return xPayment.Amount.CompareTo(yPayment.Amount)

        End Function
    End Class


    'Use indexer for access to the elements.
    ''' <summary>
    ''' Gets or sets a particular element of the collection based on the 
    ''' index passed. 
    ''' </summary>
    ''' <param name="index">An integer less than the number of elements in the collection.</param>
    ''' <value>A Payment object to be inserted in the collection.</value>
    ''' <returns>The Payment element at the specified index.</returns>
    Default Public Overloads Property Item(ByVal index As Integer) As Payment
        Get
            ' Returns the element typed as Payment. CType throws InvalidCastException if that
            ' slot holds another type, and the setter only takes a Payment.
            Return CType(MyBase.Item(index), Payment)
        End Get

        Set(ByVal Value As Payment)
            MyBase.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Sorts the ojects in the collection on the basis sort field.
    ''' </summary>
    ''' <param name="sortField">The sort field to be used.</param>
    ''' <param name="isAscending">Soring order.</param>
    ''' <remarks>
    ''' If isAscending is set to false, then the collection is sorted based in the
    ''' descending order of sort field.
    ''' Valid sort fields are EntryDate, Description and Amount. 
    ''' </remarks>
    Public Sub Sort(ByVal sortField As PaymentFields, ByVal isAscending As Boolean)

        Select Case sortField
            Case PaymentFields.EntryDate
                MyBase.Sort(New EntryDateComparer)
            Case PaymentFields.Description
                MyBase.Sort(New DescriptionComparer)
            Case PaymentFields.Amount
                MyBase.Sort(New AmountComparer)
        End Select

        ' Descending order is the ascending result reversed, so equal keys end up in the
        ' reverse of their sorted order.
        If Not isAscending Then
            MyBase.Reverse()
        End If

    End Sub
End Class
