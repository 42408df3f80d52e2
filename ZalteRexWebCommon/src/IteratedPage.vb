''' <summary>
''' Holds one entry of a paged navigation list: the record's ID, an optional display Name, the kind
''' of record it is, and PageIndex, its zero-based position in the owning PageIterator. PageIterator
''' looks up neighbours by PageIndex, so PageIndex has to equal the page's actual slot in that list.
''' </summary>
Public Class IteratedPage

    Private _ID As Integer
    Private _PageIndex As Integer
    Private _PageType As PageTypeEnum
    Private _Name As String

    Public Enum PageTypeEnum
        Task
        Project
        User
        TimeEntry
        Role
        Customer
        Notification
    End Enum


    Public Sub New()

    End Sub

    Public Property PageType() As PageTypeEnum
        Get
            Return _PageType
        End Get
        Set(ByVal Value As PageTypeEnum)
            _PageType = Value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return _ID
        End Get

        Set(ByVal Value As Integer)
            _ID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get

        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property


    Public Property PageIndex() As Integer
        Get
            Return _PageIndex
        End Get

        Set(ByVal Value As Integer)
            _PageIndex = Value
        End Set
    End Property


End Class
