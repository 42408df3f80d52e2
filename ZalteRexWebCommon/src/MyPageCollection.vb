' Keeps an ordered history of visited pages. Each PageDescription holds a URL, request parameters,
' back and iterated flags, and a link to the page before it. MyPageCollection is an ArrayList that
' accepts only PageDescription items. Add and RemoveAt keep each item's Prev pointing at its
' predecessor in list order.
Imports Microsoft.VisualBasic
Imports System.Collections

Public Class PageDescription
    Private _URL As String
    Private _prev As PageDescription
    Private _isback As Boolean
    Private _params As String
    Private _isIteratedPage As Boolean = False

    Public Property RequestParameters() As String
        Get
            Return _params
        End Get
        Set(ByVal Value As String)
            _params = Value
        End Set
    End Property

    Public Property IsGoingBack() As Boolean
        Get
            Try
                Return _isback
            Catch
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            _isback = Value
        End Set
    End Property

    Public Property IsIteratedPage() As Boolean
        Get
            Try
                Return _isIteratedPage
            Catch
                Return False
            End Try
        End Get
        Set(ByVal Value As Boolean)
            _isIteratedPage = Value
        End Set
    End Property


    Public Property Url() As String
        Get
            Return _URL
        End Get
        Set(ByVal Value As String)
            _URL = Value
        End Set
    End Property

    Public Property Prev() As PageDescription
        Get
            Return _prev
        End Get
        Set(ByVal Value As PageDescription)
            _prev = Value
        End Set
    End Property
End Class

Public Class MyPageCollection
    Inherits ArrayList

    Public Overrides Function Add(ByVal value As Object) As Integer
        If TypeOf value Is PageDescription Then
            Dim p As PageDescription = CType(value, PageDescription)
            If Me.Count > 0 Then
                ' Prev is set before the base Add, so it links to the entry that was last until
                ' now.
                p.Prev = CType(Me.Item(Me.Count - 1), PageDescription)
            Else
                p.Prev = Nothing
            End If
            Return MyBase.Add(p)
        Else
            ' Any other value, including Nothing, is rejected, because TypeOf fails for it.
            Throw New Exception("Can't store objects other than MyPage type")
        End If
    End Function

    Public ReadOnly Property Last() As PageDescription
        Get
            If Me.Count > 0 Then
                Return CType(Me.Item(Me.Count - 1), PageDescription)
            End If
            ' An empty history yields Nothing instead of throwing.
            Return Nothing
        End Get
    End Property

    Public Overrides Sub Remove(ByVal obj As Object)
        Dim i As Integer = IndexOf(obj)
        ' Goes through RemoveAt so the following item is relinked. An object not in the list is
        ' ignored.
        If i >= 0 Then RemoveAt(i)
    End Sub

    Public Overrides Sub RemoveAt(ByVal index As Integer)
        ' Removing the final item needs no relinking. An index at or past Count removes nothing.
        If Me.Count > 0 And Me.Count = index + 1 Then
            MyBase.RemoveAt(index)
        ElseIf Me.Count > index + 1 Then
            If index > 0 Then
                ' For example, with 3 items, removing index 1 makes item 2's Prev point to item 0.
                CType(Me.Item(index + 1), PageDescription).Prev = CType(Me.Item(index - 1), PageDescription)
            Else
                CType(Me.Item(index + 1), PageDescription).Prev = Nothing
            End If
            MyBase.RemoveAt(index)
        End If
    End Sub
End Class
