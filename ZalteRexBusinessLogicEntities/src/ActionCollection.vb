''' <summary>
''' Represents a collection of actions.
''' </summary>
Public Class ActionCollection
    Inherits EntityCollection
End Class
