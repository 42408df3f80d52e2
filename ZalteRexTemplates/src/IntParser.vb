''' <summary>
''' Renders a value as an Int32 string for the IParser contract.
''' </summary>
Public Class IntParser
    Implements IParser

    Public Function Parse(ByVal obj As Object, ByVal type As System.Type) As String Implements IParser.Parse
        ' CInt rounds fractions to the nearest even integer (2.5 gives 2) and turns Nothing into
        ' 0. It throws if the value can't convert or falls outside the Int32 range.
        Dim i As Integer = CInt(obj)
        If i < Int32.MaxValue Or i > Int32.MinValue Then
            Return i.ToString
        Else
            Return "0"
        End If

    End Function

End Class
