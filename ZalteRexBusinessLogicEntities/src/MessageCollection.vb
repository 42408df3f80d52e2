''' <summary>
''' Represents a collection of messages.
''' </summary>
''' <remarks>
''' A message collection represents a set of messages posted 
''' by the logged users in the system.
''' </remarks>
Public Class MessageCollection
    Inherits EntityCollection

    ''' <summary>
    ''' These hold the parent values so they can be pushed to every message in the collection.
    ''' </summary>
    Private _type As Message.ParentTypeEnum
    Private _prid As Integer

    ''' <summary>
    ''' Gets or sets the parent's ID.
    ''' </summary>
    ''' <value>An integer value for the ID.</value>
    ''' <returns>The parent's id for which the collection is 
    ''' associated.</returns>
    Public Property ParentID() As Integer
        Get
            Return _prid
        End Get
        Set(ByVal Value As Integer)
            ' Only the messages present now are updated. A message added later keeps its own
            ' ParentID until this is set again.
            _prid = Value
            For Each msgObject As Message In Me
                msgObject.ParentID = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the parent type.
    ''' </summary>
    ''' <value>Message.ParentTypeEnum.</value>
    ''' <returns>ParentTypeEnum.</returns>
    Public Property ParentType() As Message.ParentTypeEnum
        Get
            Return _type
        End Get
        Set(ByVal Value As Message.ParentTypeEnum)
            _type = Value
            ' The collection property is ParentType, but the message property it writes is
            ' ParentObjectType.
            For Each msgObject As Message In Me
                msgObject.ParentObjectType = Value
            Next
        End Set
    End Property

    ''' <summary>
    ''' Constructor that sets the parent's id and parent's type.
    ''' </summary>
    ''' <param name="parID">An integer value specifying parent's id.</param>
    ''' <param name="parType">ParentTypeEnum.</param>
    ''' <remarks>
    ''' This overloaded constructor is used to set the parent's id
    ''' and parent's type for which the collection is created.
    ''' </remarks>
    Public Sub New(ByVal parID As Integer, _
        ByVal parType As Message.ParentTypeEnum)
        ' The collection is still empty here, so these setters only store the fields.
        ParentID = parID
        ParentType = parType
    End Sub

    ''' <summary>
    ''' Default constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    'Provide indexer to access a msg based on its id
    ''' <summary>
    ''' Retrieves a message object by its id.
    ''' </summary>
    ''' <param name="aiID">The id of the message.</param>
    ''' <returns>The message object for the id given.</returns>
    Default Public ReadOnly Property MessageByID(ByVal aiID As Integer) As Message
        Get
            ' Returns the first message with this id, or Nothing if none matches.
            For Each msgObject As Message In Me
                If msgObject.MessageID = aiID Then
                    Return msgObject
                End If

            Next

            Return Nothing
        End Get
    End Property
End Class
