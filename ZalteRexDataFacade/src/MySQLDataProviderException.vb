''' <summary>
''' Exception that carries only a message, handed unchanged to the base Exception.
''' </summary>
Public Class MySQLDataProviderException : Inherits Exception

	Public Sub New(ByVal strMessage As String)
		MyBase.New(strMessage)
	End Sub

End Class
