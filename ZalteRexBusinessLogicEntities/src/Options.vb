' Holds mail-sending settings that Load fills in, rather than column mappings. Load asks the
' mapper for its GetOptions member and copies five string settings out of the returned Options. On
' any failure it falls back to empty strings. The key is fixed, so every instance reports the same
' ID.
Option Explicit On
Imports Solvetix.Core
Imports Solvetix.Core.Attributes

Public Class Options
    Inherits Entity
    Private _EmailAccount As String
    Private _EmailPassword As String
    Private _opts As Options

    Private _EmailServer As String

    Public Property FromName() As String
        Get
            Return Me._FromName
        End Get
        Set(ByVal Value As String)
            Me._FromName = Value
        End Set
    End Property

    Public Property FromAddress() As String
        Get
            Return Me._FromAddress
        End Get
        Set(ByVal Value As String)
            Me._FromAddress = Value
        End Set
    End Property

    Private _FromName As String
    Private _FromAddress As String

    Public Overloads Property EmailServer() As String
        Get
            Return Me._EmailServer
        End Get
        Set(ByVal Value As String)
            Me._EmailServer = Value
        End Set
    End Property

    Public Overloads Property EmailAccount() As String
        Get
            Return Me._EmailAccount
        End Get
        Set(ByVal Value As String)
            Me._EmailAccount = Value
        End Set
    End Property

    Public Overloads Property EmailPassword() As String
        Get
            Return Me._EmailPassword
        End Get
        Set(ByVal Value As String)
            Me._EmailPassword = Value
        End Set
    End Property

    Public Sub Load()
        Dim n As Options
        Try
            ' The mapper hands back a separate Options object. That object is kept in _opts, and
            ' its values are copied into this instance's own fields.
            n = DirectCast(MyBase.InvokeMapperMember("GetOptions", New Object() {}), Options)
            Me._opts = n
            Me._EmailAccount = Me._opts.EmailAccount
            Me._EmailPassword = Me._opts.EmailPassword
            Me._EmailServer = Me._opts.EmailServer
            Me._FromName = Me._opts.FromName
            Me._FromAddress = Me._opts.FromAddress
        Catch
            ' Any exception, including a Nothing result that fails on the first read, blanks all
            ' five settings. Values copied before the failure are therefore not left half-set.
            Me._EmailAccount = ""
            Me._EmailPassword = ""
            Me._EmailServer = ""
            Me._FromName = ""
            Me._FromAddress = ""
        End Try
    End Sub

    Public Overrides Property ID() As Object
        Get
            ' Always 0, and the setter discards its value.
            Return 0
        End Get
        Set(ByVal Value As Object)

        End Set
    End Property

End Class
