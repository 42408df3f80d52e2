' Saves, copies, deletes and lists file attachments that belong to tasks and projects. Saving or
' copying first sets each attachment's parent ID and type, then builds the parent's folder under
' the configured root and passes both to the shared attachment mapper. Removing an attachment
' builds the folder from the attachment's stored parent type instead. Saves, bulk deletes and
' removals report each change through Common.Link, and a removal also writes a workflow entry on
' its parent. Two callback delegates and an XML project importer contract follow the class.
Imports System
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade.Operations

Public Class AttachmentService
       ''' <summary>
       ''' Shared resource provider, read once when the type is initialized; it supplies the
       ''' localized workflow text written when an attachment is removed.
       ''' </summary>
       Private Shared RM As Common.IResourceProvider = Common.Configuration.ResourceProvider

	Public Sub New()
	End Sub

       Public Shared ReadOnly Property Mapper() As DACAttachments
           Get
               ' The registry result is cast to DACAttachments, so if another mapper type is
               ' registered for Attachment, this property throws InvalidCastException.
               Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Attachment)), DACAttachments)
           End Get
       End Property

	Public Shared Sub SaveAttachments(ByRef acolAttach As AttachmentCollection, ByRef aobjParent As Object, ByVal loggedUser As User)
		'ako je kolekcija null ili prazna nema svrhe nastaviti...
		If Not (acolAttach Is Nothing) AndAlso acolAttach.Count <> 0 AndAlso Not (aobjParent Is Nothing) Then

               Dim objAttach As Attachment
               Dim addFile As Boolean = True
               Dim path As String
               For Each objAttach In acolAttach
                   If TypeOf aobjParent Is Task Then
                       'sad je prakticno isto
                       Dim parentTask As Task = CType(aobjParent, Task)
                       objAttach.ParentID = parentTask.TaskID
                       objAttach.ParType = Attachment.ParentTypeEnum.Task

                       ' For ProjectID 7 and TaskID 42 this gives RootFolder &
                       ' "projects\7\tasks\42"; no separator is added before "projects", so
                       ' RootFolder is expected to end with one.
                       path = Common.Configuration.RootFolder & "projects\" & parentTask.ProjectID & "\tasks\" & _
                               parentTask.TaskID

                       ' If a file with the same name is already among the task's attachments, it
                       ' is skipped: it is neither saved nor reported.
                       addFile = (parentTask.Attachments.GetAttachByFileName(objAttach.FileName) Is Nothing)
                   ElseIf TypeOf aobjParent Is Project Then
                       Dim parentProject As Project = CType(aobjParent, Project)
                       objAttach.ParentID = parentProject.ProjectID
                       objAttach.ParType = Attachment.ParentTypeEnum.Project

                       path = Common.Configuration.RootFolder & "projects\" & parentProject.ProjectID

                       addFile = (parentProject.Attachments.GetAttachByFileName(objAttach.FileName) Is Nothing)

                   End If

                   If addFile Then
                       'sacuvaj objekat Attachments
                       Mapper.Save(objAttach, path)
                       ' Nothing comes first and the new attachment second, the reverse of the
                       ' order used by the delete and remove calls below.
                       Common.Link.Instance.OnChanged(loggedUser, Nothing, objAttach)
                   End If
               Next
		End If
	End Sub

       Public Shared Sub UpdateAttachesToLinkedObject(ByRef acolAttach As AttachmentCollection, ByRef aobjParent As Object, ByRef originObject As Object, ByVal loggedUser As User)
           If Not (acolAttach Is Nothing) AndAlso acolAttach.Count <> 0 AndAlso Not (aobjParent Is Nothing) Then
               Dim objAttach As Attachment
               Dim addFile As Boolean = True
               Dim path As String
               Dim originPath As String
               For Each objAttach In acolAttach
                   If TypeOf aobjParent Is Task Then
                       Dim parentTask As Task = CType(aobjParent, Task)
                       objAttach.ParentID = parentTask.TaskID
                       objAttach.ParType = Attachment.ParentTypeEnum.Task
                       ' Only a Task parent is handled here; the destination folder and the
                       ' file-name check match SaveAttachments.
                       path = Common.Configuration.RootFolder & "projects\" & parentTask.ProjectID & "\tasks\" & parentTask.TaskID
                       addFile = (parentTask.Attachments.GetAttachByFileName(objAttach.FileName) Is Nothing)
                   End If

                   If TypeOf originObject Is Task Then
                       ' The origin task's ProjectID and TaskID are read late-bound from Object,
                       ' so Mapper.Copy receives both the source and destination folders.
                       originPath = Common.Configuration.RootFolder + "projects\" & originObject.ProjectID & "\tasks\" & originObject.TaskID
                   End If

                   If (addFile = True) Then
                       ' Unlike a save, a copy raises no change notification.
                       Mapper.Copy(objAttach, path, originPath, aobjParent)
                   End If
               Next
           End If
       End Sub

	Public Shared Sub DeleteAttachments(ByVal aiParentID As Integer, ByVal aiParentType As Integer, ByVal loggedUser As User)
           ' The collection is loaded before the delete so the loop below can report each removed
           ' record.
           Dim colAttach As AttachmentCollection = Mapper.GetAttachments(aiParentID, aiParentType)
           Mapper.DeleteAttachments(aiParentID, aiParentType)
           For Each obja As Attachment In colAttach
               Common.Link.Instance.OnChanged(loggedUser, obja, Nothing)
           Next
	End Sub 'DeleteAttachments

	Public Shared Sub RemoveAttachment(ByRef aobjAtt As Attachment, ByVal loggedUser As User)
		' An attachment with ParentID 0 is ignored entirely.
		If Not (aobjAtt Is Nothing) AndAlso aobjAtt.ParentID <> 0 Then
               Dim path As String
               Dim parentProject As Project
               If aobjAtt.ParType = Attachment.ParentTypeEnum.Task Then
                   ' For a task parent, the project is fetched only to build the folder path; the
                   ' task is looked up again below for the workflow entry.
                   parentProject = CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Task)).Find(aobjAtt.ParentID), Task).Project
                   path = Common.Configuration.RootFolder & "projects\" & parentProject.ProjectID & "\tasks\" & aobjAtt.ParentID
                   ' The workflow entry is recorded before the mapper removes the attachment.
                   WorkflowService.AddWorkflowEntry(CType(TaskService.Mapper.Find(aobjAtt.ParentID), Entity), WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachRemoved"), loggedUser.UserID, 0)
               ElseIf aobjAtt.ParType = Attachment.ParentTypeEnum.Project Then
                   path = Common.Configuration.RootFolder & "projects\" & aobjAtt.ParentID
                   WorkflowService.AddWorkflowEntry(CType(ProjectService.Mapper.Find(aobjAtt.ParentID), Entity), WorkflowEntry.ActionEnum.Update, 0, RM.GetResourceString("wfl_AttachRemoved"), loggedUser.UserID, 0)
               End If

               Mapper.Remove(aobjAtt, path)
               Common.Link.Instance.OnChanged(loggedUser, aobjAtt, Nothing)
           End If
	End Sub 'RemoveAttachment

	Public Shared Function GetAllAttachmentsForProject(ByVal projID As Integer, ByVal loggedUser As User) As System.Data.DataSet
           Dim list As New ArrayList()
           ' The IDs of the tasks, bugs and requests this user is authorized for in the project
           ' are collected and passed to the mapper together with projID.
           list.AddRange(PermissionSystem.PermissionService.GetAuthorizedTaskList(loggedUser, projID))
           list.AddRange(PermissionSystem.PermissionService.GetAuthorizedBugList(loggedUser, projID))
           list.AddRange(PermissionSystem.PermissionService.GetAuthorizedRequestList(loggedUser, projID))

           ' ToArray with a type throws InvalidCastException if any collected ID is not an
           ' Integer; an empty list gives an empty array.
           Dim idList As Integer() = DirectCast(list.ToArray(GetType(Integer)), Integer())

           Dim ds As System.Data.DataSet = Mapper.GetAllAttachmentsForProject(projID, idList)
           Dim col As New System.Data.DataColumn("AttachedTo")

		If Not (ds Is Nothing) Then
               ' The extra "AttachedTo" column is added to the first table and filled row by row
               ' below.
               ds.Tables(0).Columns.Add(col)


               For Each dr As System.Data.DataRow In ds.Tables(0).Rows
                   Dim parentType As Object = dr("ParentType")
                   ' ParentType 1 rows get "TaskType: Title", for example "Bug: Login fails", and
                   ' type 4 rows get the project label; rows of any other type keep DBNull in
                   ' AttachedTo.
                   If parentType = 1 Then 'Task
                       Dim parentTask As Task = TaskService.Mapper.Find(dr("ParentID"))
                       dr("AttachedTo") = parentTask.TaskType.ToString() + ": " + parentTask.Title

                   ElseIf parentType = 4 Then 'Project
                       ' The label uses projID rather than the row's ParentID.
                       Dim parentProject As Project = ProjectService.Mapper.Find(projID)
                       dr("AttachedTo") = "Project: " + parentProject.Name

                   End If
               Next
		End If

		Return ds
	End Function 'GetAllAttachmentsForProject

End Class 'AttachmentService

   ''' <summary>
   ''' Callback that returns the selected users as a Hashtable.
   ''' </summary>
   Public Delegate Function GetSelectedUserListMethod() As Hashtable

   ''' <summary>
   ''' Callback that returns temporary project information as an untyped Object.
   ''' </summary>
   Public Delegate Function GetTempProjectInfoMethod() As Object

   Public Interface IXmlProjectImporter

       Property ProjectName() As String

       Property ProjectDescription() As String

       Property ProjectID() As Integer

       Function Import(ByVal performedBy As User) As Boolean

       ''' <summary>
       ''' Gives an implementation the two callbacks declared above, so it can ask its caller for
       ''' the selected users and the temporary project info.
       ''' </summary>
       Sub AttachMethods(ByVal selectedUsersMethod As GetSelectedUserListMethod, ByVal tempProjectInfoMethod As GetTempProjectInfoMethod)

   End Interface
