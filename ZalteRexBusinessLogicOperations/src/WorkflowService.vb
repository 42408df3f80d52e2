' Records history entries for tasks and projects. AddWorkflowEntry fills a WorkflowEntry from its
' arguments, stamps it with the current local time and links it to the source object. It then
' saves the entry through Mapper, which is resolved from MapperRegistry by the WorkflowEntry type
' on each access.
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.Common
Imports Solvetix.Core.Mapping

Public Class WorkflowServiceException
	Inherits EPException

	Public Sub New()
		MyBase.New("Error performing WorkflowOperation")
	End Sub

End Class

Public Class WorkflowService

	Public Sub New()
	End Sub

	Public Shared ReadOnly Property Mapper() As DACWorkflow
		Get
			Return CType(MapperRegistry.GetMapper(GetType(WorkflowEntry)), DACWorkflow)
		End Get
	End Property

	Public Shared Function AddWorkflowEntry(ByRef aobjWflSrc As Entity, ByVal Action As WorkflowEntry.ActionEnum, ByVal CustomAction As Integer, ByVal astrDescr As String, ByVal aiUserID As Integer, Optional ByVal aiOwnerID As Integer = 0) As WorkflowEntry
		Dim actingUser As User = CType(UserService.Mapper.Find(aiUserID), User)
		Dim entry As New WorkflowEntry()
		With entry
			.UserID = aiUserID
			.Action = Action
			.CustomAction = CustomAction
			.Description = astrDescr
			.EntryDate = Now
			.OwnerID = aiOwnerID
		End With
		' ObjectID and ObjectType are set only when the source is a Task or a Project; any other
		' Entity is saved without them.
		If TypeOf aobjWflSrc Is ZalteRex.BusinessLogic.Entities.Task Then
			Dim wflTask As ZalteRex.BusinessLogic.Entities.Task = CType(aobjWflSrc, ZalteRex.BusinessLogic.Entities.Task)
			With entry
				.ObjectID = wflTask.TaskID
				.ObjectType = WorkflowEntry.ObjectTypeEnum.Task
			End With
		ElseIf TypeOf aobjWflSrc Is Project Then
			Dim wflProject As Project = CType(aobjWflSrc, Project)
			With entry
				.ObjectID = wflProject.ProjectID
				.ObjectType = WorkflowEntry.ObjectTypeEnum.Project
			End With
		End If
		' Any result other than Insert throws, so callers never get back an entry that was
		' not saved.
		Dim saveResult As MapperBase.SaveResultEnum = Mapper.Save(entry)
		If saveResult = MapperBase.SaveResultEnum.Insert Then
			Return entry
		Else
			Throw New WorkflowServiceException()
		End If
	End Function

End Class
