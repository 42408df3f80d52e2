''' <summary>
''' Carries an ArrayList of IDs, created on first read, and a Boolean flag that callers set and
''' read; nothing here acts on either value.
''' </summary>
Public Class CopyTasksHelper
    Private _ids As ArrayList
    ''' <summary>
    ''' Defaults to False until a caller sets it through NeedToRedirect.
    ''' </summary>
    Private _needToRedirect As Boolean

    Public ReadOnly Property TaskIDS() As ArrayList
        Get
            ' Created on first read, so TaskIDS is never Nothing.
            If _ids Is Nothing Then
                _ids = New ArrayList
            End If
            Return _ids
        End Get
    End Property

    Public Property NeedToRedirect() As Boolean
        Get
            Return _needToRedirect
        End Get
        Set(ByVal Value As Boolean)
            _needToRedirect = Value
        End Set
    End Property
End Class
