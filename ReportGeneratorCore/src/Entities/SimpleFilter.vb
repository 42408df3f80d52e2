Namespace Entities

    ''' <summary>
    ''' A list of field conditions that every row of a report must meet.
    ''' </summary>
    Public Class SimpleFilter
        Private _destination As FilterDestinationEnum
        Private _conditions As New ArrayList

        Public Sub New(ByVal destination As FilterDestinationEnum)
            _destination = destination
        End Sub

        Public ReadOnly Property Destination() As FilterDestinationEnum
            Get
                Return _destination
            End Get
        End Property

        ''' <summary>
        ''' The FieldFilterCondition items.
        ''' </summary>
        Public ReadOnly Property Conditions() As ArrayList
            Get
                Return _conditions
            End Get
        End Property

        Friend Function Matches(ByVal row As DataRow) As Boolean
            For Each cond As FieldFilterCondition In _conditions
                If Not cond.Matches(row) Then Return False
            Next
            Return True
        End Function

    End Class

End Namespace
