''' <summary>
''' Keeps an ordered list of IteratedPage entries of one record kind so a screen can step to the
''' previous or next record. The shared GetPageList builders fill it from an ID array or a DataView
''' and number PageIndex from zero in insertion order. Setting Current then fetches its neighbours
''' by that index, and GetIndexByID maps a record ID back to a position.
''' </summary>
Public Class PageIterator
    Inherits ArrayList

    Private _current As IteratedPage
    Private _next As IteratedPage
    Private _prev As IteratedPage
    Private _PageType As IteratedPage.PageTypeEnum

    Public Sub New()

    End Sub

    Public Property PageType() As IteratedPage.PageTypeEnum
        Get
            Return _PageType
        End Get
        Set(ByVal Value As IteratedPage.PageTypeEnum)
            _PageType = Value
        End Set
    End Property


    ''' <summary>
    ''' Setting Current fetches Prev and Next by PageIndex: in a three-page list, index 0 gives Prev
    ''' Nothing and Next page 1, and index 2 gives Next Nothing.
    ''' </summary>
    Public Property Current() As IteratedPage
        Get
            Return _current
        End Get

        Set(ByVal Value As IteratedPage)
            _current = Value

            If _current.PageIndex > 0 Then
                _prev = Item(_current.PageIndex - 1)
            Else
                _prev = Nothing
            End If

            If _current.PageIndex < (Count - 1) Then
                _next = Item(_current.PageIndex + 1)
            Else
                _next = Nothing
            End If

        End Set
    End Property


    ''' <summary>
    ''' Setting Next or Prev directly leaves them out of step with Current until Current is set
    ''' again.
    ''' </summary>
    Public Property [Next]() As IteratedPage
        Get
            Return _next
        End Get

        Set(ByVal Value As IteratedPage)
            _next = Value
        End Set
    End Property


    Public Property Prev() As IteratedPage
        Get
            Return _prev
        End Get

        Set(ByVal Value As IteratedPage)
            _prev = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates one page per ID in array order, so page j holds IDs(j); an empty array gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function GetPageList(ByVal _type As IteratedPage.PageTypeEnum, ByVal IDs() As Integer) As PageIterator

        Dim pList As PageIterator
        pList = New PageIterator
        pList.PageType = _type

        Dim j As Integer
        Dim objPage As IteratedPage

        For j = 0 To UBound(IDs)
            objPage = New IteratedPage
            objPage.PageType = _type
            objPage.ID = IDs(j)
            objPage.PageIndex = j
            pList.Add(objPage)
        Next

        Return pList

    End Function

    ''' <summary>
    ''' For Project and for Task (the Case Else branch), a row is added only when its ID differs
    ''' from the previous row's, so rows must be grouped by that ID: ProjectID rows 7, 7, 9, 7 give
    ''' pages 7, 9, 7. The other kinds add every row.
    ''' </summary>
    Public Shared Function GetPageList(ByVal _type As IteratedPage.PageTypeEnum, ByVal _dview As System.Data.DataView) As PageIterator
        Dim pList As PageIterator
        pList = New PageIterator
        Dim objPage As IteratedPage
        objPage = New IteratedPage
        objPage.PageType = _type
        pList.PageType = _type
        ' iPageCount counts only the pages that were added, which keeps PageIndex contiguous when
        ' rows are skipped.
        Dim iPageCount, i, iParentID As Integer
        Dim bAdd As Boolean
        Dim drv As System.Data.DataRowView
        iPageCount = 0
        iParentID = 0
        bAdd = False
        For i = 0 To _dview.Count - 1
            drv = _dview.Item(i)

            Select Case _type
                Case IteratedPage.PageTypeEnum.Project
                    If iParentID <> drv.Item("ProjectID") Then
                        objPage.ID = drv.Item("ProjectID")
                        bAdd = True
                        iParentID = drv.Item("ProjectID")
                    Else
                        bAdd = False
                    End If

                Case IteratedPage.PageTypeEnum.User
                    objPage.ID = drv.Item("UserID")
                    objPage.Name = drv.Item("UserName")
                    bAdd = True

                Case IteratedPage.PageTypeEnum.TimeEntry
                    objPage.ID = drv.Item("EntryLogID")
                    bAdd = True
                Case IteratedPage.PageTypeEnum.Role
                    objPage.ID = drv.Item("RoleID")
                    bAdd = True
                Case IteratedPage.PageTypeEnum.Customer
                    objPage.ID = drv.Item("CustomerID")
                    bAdd = True
                Case IteratedPage.PageTypeEnum.Notification
                    objPage.ID = drv.Item("NotificationID")
                    bAdd = True


                Case Else

                    If iParentID <> drv.Item("TaskID") Then
                        objPage.ID = drv.Item("TaskID")
                        bAdd = True
                        iParentID = drv.Item("TaskID")
                    Else
                        bAdd = False
                    End If

            End Select

            If bAdd = True Then
                objPage.PageIndex = iPageCount
                pList.Add(objPage)
                ' A new object follows each Add because the list holds the reference; reusing
                ' objPage would change the page just added.
                objPage = New IteratedPage
                objPage.PageType = _type
                iPageCount = iPageCount + 1
            End If

        Next
        Return pList

    End Function

    ''' <summary>
    ''' Linear search that returns the PageIndex of the first page with that ID; with no match the
    ''' function ends without a Return and yields 0.
    ''' </summary>
    Public Function GetIndexByID(ByVal PID As Integer) As Integer
        Dim objPage As IteratedPage
        For Each objPage In Me
            If objPage.ID = PID Then
                Return objPage.PageIndex
            End If

        Next
    End Function

    ''' <summary>
    ''' Shadows ArrayList.Item so the result comes back typed as IteratedPage; calls made through an
    ''' ArrayList reference still reach the base member.
    ''' </summary>
    Default Public Shadows Property Item(ByVal index As Integer) As IteratedPage
        Get
            Return CType(MyBase.Item(index), IteratedPage)
        End Get
        Set(ByVal Value As IteratedPage)
            MyBase.Item(index) = Value
        End Set
    End Property

    Public Shadows Function Add(ByVal value As IteratedPage) As Integer
        Return MyBase.Add(value)
    End Function

End Class
