''' <summary>
''' Contract for turning a value, with a type hint, into its string form.
''' </summary>
Public Interface IParser
    Function Parse(ByVal obj As Object, ByVal type As System.Type) As String
End Interface
