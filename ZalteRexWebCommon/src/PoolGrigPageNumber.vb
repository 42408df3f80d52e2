''' <summary>
''' Holds the page each grid was last showing, one PageNumber per grid, matched by its GridId.
''' </summary>
Public Class PoolGrigPageNumber
    Inherits CollectionBase

    ' This is the default property. 
    ' The "default property" is used when you call Objectname(1) -- it sort of implies that 
    ' the object is an array, and item n of the array is being retrieved/stored. 
    ' Think of it like making a class act like an array, and you are indexing into the 
    ' array to get the element out you want, and that element is your Type. 
    Default Public Property Item(ByVal index As Integer) As PageNumber
        Get
            ' The appropriate item is retrieved from the List object and 
            ' explicitly cast to the proper type. 
            Return CType(List.Item(index), PageNumber)
        End Get
        Set(ByVal Value As PageNumber)
            ' The appropriate item is set in the List object. 
            List.Item(index) = Value
        End Set
    End Property

    ' This method adds the specified object to the collection. 
    Public Function Add(ByVal value As PageNumber) As Integer
        ' The item is added to the List object. 
        Return (List.Add(value))
    End Function

    ' This method passes the IndexOf method to the List object. 
    Public Function IndexOf(ByVal value As PageNumber) As Integer
        Return (List.IndexOf(value))
    End Function

    ' This method passes the Insert method to the List object. 
    Public Sub Insert(ByVal index As Integer, ByVal value As PageNumber)
        List.Insert(index, value)
    End Sub

    ' This method passes the Remove method to the List object. 
    Public Sub Remove(ByVal value As PageNumber)
        List.Remove(value)
    End Sub

    ' This method passes the Contains method to the List object. 
    Public Function Contains(ByVal value As PageNumber) As Boolean
        Return (List.Contains(value))
    End Function
    ''' <summary>
    ''' Returns the Number of the first entry whose GridId equals Id, so a later entry with the same
    ''' id is never read.
    ''' </summary>
    Public Function GetPageNumber(ByVal Id As String) As Integer
        Dim p As PageNumber
        For Each p In List
            If p.GridId = Id Then
                Return p.Number
            End If
        Next
        ' A grid with no entry gives 0, the same value an entry storing page 0 would give.
        Return 0
    End Function
End Class
