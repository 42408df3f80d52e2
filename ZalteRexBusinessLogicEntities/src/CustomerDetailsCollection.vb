   ''' <summary>
   ''' Represents a collection of all the customers.
   ''' </summary>
Public Class CustomerDetailsCollection
	Inherits EntityCollection

End Class
