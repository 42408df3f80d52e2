' Maps board messages to the TT_MessageBoard table and wraps three stored procedures on messages
' that belong to a parent object, which is named by an ID and a parent type. Counts come back as a
' raw DataTable. Message lists are turned into Message objects row by row. Deletion discards the
' procedure's result.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Activator

Namespace Operations
Public Class DACMsgBoard
	Inherits Solvetix.Core.Mapping.MapperBase

#Region " Generated code "
	Private Shared ReadOnly storage As StorageProxy  = StorageProxy.Storage
    Public Overrides ReadOnly Property PersistentCollectionType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.MessageCollection"
        End Get
    End Property

    Public Overrides ReadOnly Property PersistentType() As String
        Get
            Return "ZalteRex.BusinessLogic.Entities.Message"
        End Get
    End Property

    Public Overrides ReadOnly Property PKName() As String
        Get
            Return "MessageID"
        End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TT_MessageBoard"
        End Get
    End Property
    Public Overrides ReadOnly Property DomainObjectType() As System.Type
        Get
            Return GetType(Message)
        End Get
    End Property

#End Region

	''' <summary>
	''' Sends the whole ID array and the parent type in one call, in that order, which is the
	''' reverse of the ID-then-type order the other two procedures use. The result is converted
	''' straight to a DataTable, not taken from a DataSet.
	''' </summary>
	Public Function GetMessageCount(ByVal parType As ZalteRex.BusinessLogic.Entities.Message.ParentTypeEnum, ByVal ids As Integer()) As DataTable
		Return CType(storage.ExecuteCommand("sp_GetObjectBoardMessagesCount", ids, parType), DataTable)
	End Function

	Public Function GetBoardMessages(ByVal ParentID As Integer, ByVal ParentType As Message.ParentTypeEnum) As MessageCollection
        Dim boardMessage As Message
        Dim boardMessageCollection As New MessageCollection
		Dim ds As DataSet
        ds = DirectCast(storage.ExecuteCommand("sp_ReadObjectBoardMessages", ParentID, ParentType), DataSet)
		' Only the first result table is read, so a parent with no messages gives an empty
		' collection.
		For Each MessageRow As DataRow In ds.Tables(0).Rows
            boardMessage = DirectCast(CreateObject(MessageRow), Message)
            boardMessageCollection.Add(boardMessage)
        Next
		Return boardMessageCollection
	End Function

	''' <summary>
	''' Takes the parent type as a plain Integer rather than the enum, and ignores whatever the
	''' procedure returns.
	''' </summary>
	Public Sub DeleteMessages(ByVal parentID As Integer, ByVal parentType As Integer)
		Dim sp As String = "sp_DeleteMessages"
		storage.ExecuteCommand(sp, parentID, parentType)
	End Sub
End Class
End Namespace
