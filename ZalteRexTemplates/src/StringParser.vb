''' <summary>
''' Renders any value with Convert.ToString for the IParser contract, giving an empty string for
''' Nothing.
''' </summary>
Public Class StringParser
    Implements IParser
    Public Function Parse(ByVal obj As Object, ByVal type As System.Type) As String Implements IParser.Parse
        Dim s As String = Convert.ToString(obj)
        If s.Length > 0 Then
            Return s
        Else
            Return ""
        End If
    End Function
End Class
