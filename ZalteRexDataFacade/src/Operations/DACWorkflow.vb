Imports Solvetix.Core
Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Data
Imports ZalteRex.BusinessLogic.Entities

Namespace Operations

	''' <summary>
	''' DAC for workflow entries
	''' </summary>
	Public Class DACWorkflow
		Inherits MapperBase

#Region " Runtime Proxy "

		''' <summary>
		''' One proxy instance is shared by every instance of this class.
		''' </summary>
		Private Shared storage As StorageProxy = StorageProxy.Storage

#End Region

#Region " Metadata "

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PersistentCollectionType() As String
			Get
				Return "ZalteRex.BusinessLogic.Entities.WorkflowCollection"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PersistentType() As String
			Get
				Return "ZalteRex.BusinessLogic.Entities.WorkflowEntry"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property PKName() As String
			Get
				Return "WflID"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property TableName() As String
			Get
				Return "TT_Workflow"
			End Get
		End Property

		''' <inheritdoc/>
		Public Overrides ReadOnly Property DomainObjectType() As System.Type
			Get
				Return GetType(ZalteRex.BusinessLogic.Entities.WorkflowEntry)
			End Get
		End Property

#End Region

		''' <summary>
		''' Gets the workflow history entries of the given object
		''' </summary>
		Public Function GetWorkflowCollection(ByVal aiObjID As Integer, ByVal aiObjType As Integer) As WorkflowCollection
			Dim ds As DataSet = storage.ExecuteCommand("sp_GetWorkflowHistory", aiObjID, aiObjType)
			Dim wc As New WorkflowCollection
			' One entry per row, in the order the command returns them. An object with no history
			' gives an empty collection, not Nothing.
			For Each dr As DataRow In ds.Tables(0).Rows
				Dim we As WorkflowEntry = CType(CreateObject(dr), WorkflowEntry)
				wc.Add(we)
			Next
			Return wc
		End Function

		''' <summary>
		''' Gets the owner ID of the given object
		''' </summary>
		Public Function GetOwnerID(ByVal aiObjID As Integer, ByVal aObjType As Integer) As Integer
			' CType turns a Nothing result into 0, so 0 can mean either no owner or no row.
			Return CType(storage.ExecuteCommand("sp_GetObjectOwnerID", aiObjID, aObjType), Integer)
		End Function

		''' <summary>
		''' Gets the workflow history of the given object
		''' </summary>
		Public Function GetWflHistoryForObject(ByVal objID As Integer, ByVal objType As WorkflowEntry.ObjectTypeEnum) As DataSet
			' The enum is passed as its numeric value.
			Return CType(storage.ExecuteCommand("sp_GetWflHistoryForObject", objID, objType), DataSet)
		End Function

		''' <summary>
		''' Gets the creation date of the given task
		''' </summary>
		Public Function GetCreationDateForTask(ByVal taskID As Integer) As String
			' The date comes back as text, and its format is whatever the command produces.
			Return CType(storage.ExecuteCommand("sp_GetCreationDate", taskID), String)
		End Function

	End Class
End Namespace
