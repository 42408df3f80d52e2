''' <summary>
''' Describes one navigation tab: a display Name, the Path of the page it links to, and image URLs
''' for its normal and selected states. The two-argument constructor leaves both image URLs as
''' Nothing. Tools.GetIndex and Tools.GetIndexByPageName compare page names against Path to find
''' which tab is active.
''' </summary>
Public Class TabItem

    Private _name As String
    Private _path As String
    Private _imageUrl As String
    Private _selImgUrl As String

    Public Sub New(ByVal newName As String, ByVal newPath As String, ByVal imgUrl As String, ByVal selimgUrl As String)
        _name = newName
        _path = newPath
        _imageUrl = imgUrl
        _selImgUrl = selimgUrl
    End Sub

    Public Sub New(ByVal newName As String, ByVal newPath As String)
        _name = newName
        _path = newPath
    End Sub

    Public Property SelectedImageUrl() As String
        Get
            Return _selImgUrl
        End Get
        Set(ByVal Value As String)
            _selImgUrl = Value
        End Set
    End Property

    Public Property ImageUrl() As String
        Get
            Return _imageUrl
        End Get
        Set(ByVal Value As String)
            _imageUrl = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property Path() As String
        Get
            Return _path
        End Get
        Set(ByVal Value As String)
            _path = Value
        End Set
    End Property
End Class
