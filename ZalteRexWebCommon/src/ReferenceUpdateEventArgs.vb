''' <summary>
''' Carries the refreshed lookup table of ObjectCardPage.AfterReferenceUpdate; its TableName tells
''' which reference it holds.
''' </summary>
Public Class ReferenceUpdateEventArgs
    Inherits EventArgs

    Private _dataTable As DataTable

    Public Sub New(ByVal table As DataTable)
        _dataTable = table
    End Sub

    Public ReadOnly Property DataTable() As DataTable
        Get
            Return _dataTable
        End Get
    End Property
End Class
