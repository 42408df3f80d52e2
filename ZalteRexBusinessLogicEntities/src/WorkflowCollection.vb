''' <summary>
''' Holds workflow entries together with the ID and type of the object they belong to. These are set
''' through the two-argument constructor or the ObjectID and ObjectType properties. The
''' parameterless constructor leaves them at zero and the enum default. Add is a typed overload that
''' passes a WorkflowEntry to the base Add and returns its result.
''' </summary>
Public Class WorkflowCollection
    Inherits EntityCollection

    Private _objID As Integer
    Private _objType As WorkflowEntry.ObjectTypeEnum

    Public Property ObjectID() As Integer
        Get
            Return Me._objID
        End Get
        Set(ByVal Value As Integer)
            Me._objID = Value
        End Set
    End Property

    Public Property ObjectType() As WorkflowEntry.ObjectTypeEnum
        Get
            Return Me._objType
        End Get
        Set(ByVal Value As WorkflowEntry.ObjectTypeEnum)
            Me._objType = Value
        End Set
    End Property

    Sub New(ByVal objID As Integer, ByVal objType As WorkflowEntry.ObjectTypeEnum)
        Me._objID = objID
        Me._objType = objType
    End Sub

    Sub New()
    End Sub

    Public Overloads Function Add(ByVal value As WorkflowEntry) As Integer
        Return MyBase.Add(value)
    End Function
End Class
