' Creates, updates, removes, duplicates and lists projects by combining the registered mappers
' with the attachment, category, task, workflow and permission services. AddNewProject and
' UpdateProject copy raw form values onto a Project and save it. They then save or synchronise its
' members, categories, expenses and payments, check each save against the expected Insert or
' Update result, and wrap any failure in ProjectServiceException. DuplicateProject reads an
' existing project, clears IDs on its members and categories, passes them through AddNewProject,
' and then copies the task tree parent by parent through the recursive SaveChildRows. Two
' thread-static fields carry a notification failure out of that recursion, so it is rethrown only
' after every task has been attempted. The OnSaveCustomFields event lets listeners act on a
' project just before it is saved.
Imports System.Exception
Imports System.Collections
Imports System.Collections.Generic

Imports Solvetix.Core.Mapping
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Metadata
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Common
Imports ZalteRex.Templates

''' <summary>
''' Every member is Shared; the only per-thread state is the pair of ThreadStatic fields at the end,
''' so duplications running on different threads keep separate notification flags.
''' </summary>
Public Class ProjectService


    ''' <summary>
    ''' Looks the mapper up in MapperRegistry on every access and converts it to DACProjects, so the
    ''' registry must return that mapper type for Project or the getter throws InvalidCastException.
    ''' </summary>
    Public Shared ReadOnly Property Mapper() As DACProjects
        Get
            Return MapperRegistry.GetMapper(GetType(Project))
        End Get
    End Property

    ''' <summary>
    ''' Same registry lookup as Mapper, but for Status, converted to DACStatuses.
    ''' </summary>
    Public Shared ReadOnly Property StatusMapper() As DACStatuses
        Get
            Return MapperRegistry.GetMapper(GetType(Status))
        End Get
    End Property

    ''' <summary>
    ''' Takes the latest estimated completion date in the task tree, caps it at the project's own
    ''' date and adds one day. Example: tasks ending on day 10 and a project ending on day 20 give
    ''' day 11; a task ending on day 25 is capped to day 20 and gives day 21.
    ''' </summary>
    Public Shared Function GetLastCompletionDate(ByVal prj As Project) As DateTime
        Dim retDate As DateTime = GetLastCompletionDate(prj.Tasks)
        If retDate.CompareTo(prj.EstCompletionDate) > 0 Then retDate = prj.EstCompletionDate
        Dim defDate As New DateTime(1, 1, 1)
        ' DateTime's minimum value means no task carried a date, or the cap reduced the result to
        ' a project date that was never set, so the project's date is returned unchanged.
        If DateTime.Equals(defDate, retDate) Then
            Return prj.EstCompletionDate
        Else
            Return retDate.AddDays(1)
        End If
    End Function

    ''' <summary>
    ''' Recursively returns the largest EstCompletionDate among the tasks and all their descendants;
    ''' retDate starts at DateTime's minimum value, so an empty collection returns that value.
    ''' </summary>
    Public Shared Function GetLastCompletionDate(ByRef acolTasks As TaskCollection) As DateTime
        Dim retDate As DateTime
        Dim ltd As DateTime
        ltd = New DateTime(1900, 1, 1)
        ' Nothing gives the same minimum value as an empty collection, which the single-project
        ' overload treats as having no task date.
        If acolTasks Is Nothing Then Return New DateTime(1, 1, 1)

        Dim tmpTask As Task

        ' The collection is enumerated through an ArrayList cast, so at run time TaskCollection
        ' must be an ArrayList.
        For Each tmpTask In CType(acolTasks, ArrayList)
            If retDate < tmpTask.EstCompletionDate Then retDate = tmpTask.EstCompletionDate
            ' Any exception while reading or walking a task's children is swallowed, so that
            ' subtree adds nothing and the loop continues with the next sibling.
            Try
                Dim childTasks As TaskCollection = tmpTask.Tasks
                ltd = GetLastCompletionDate(childTasks)
                If ltd > retDate Then retDate = ltd
            Catch
            End Try
        Next

        Return retDate
    End Function

    ''' <summary>
    ''' Returns True only when both objects are given, the project names a non-zero auto-assign user
    ''' for "bugs", that user exists and is enabled, and the project's bug category can be found;
    ''' every other path leaves the Boolean at False.
    ''' </summary>
    Public Shared Function AutoAssign(ByVal loggedUser As User, ByVal aobjBug As Task, ByRef aobjPj As Project) As Boolean
        Dim result As Boolean
        If Not aobjPj Is Nothing And Not aobjBug Is Nothing Then
            ' A value of 0 from GetAutoAssignUserID is the case that skips the user lookup and
            ' returns False.
            Dim uaID As Integer = CInt(aobjPj.GetAutoAssignUserID("bugs"))
            If uaID <> 0 Then
                Dim ua As User = CType(MapperRegistry.GetMapper(GetType(User)).Find(uaID), User)
                If Not ua Is Nothing AndAlso ua.Enabled Then
                    Dim tmpS As String = ""
                    Dim cat As Category = CType(CategoryService.Mapper.Find(aobjPj.BugCategoryID), Category)
                    result = Not cat Is Nothing
                Else
                End If
            Else
                result = False
            End If
        Else
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs in a fixed order: fill the project, save it as new, then attachments, members,
    ''' categories, the bug and request category choice, expenses, payments, a workflow entry and a
    ''' cache cleanup. Every child save must report Insert, which requires the children to have no
    ''' stored ID yet.
    ''' </summary>
    Public Shared Function AddNewProject(ByVal name As String, ByVal description As String, ByVal estCompletionDate As String, _
            ByVal estDuration As String, ByVal billingType As Project.BillingTypeEnum, ByVal amount As Decimal, _
            ByVal statusNum As Integer, ByVal autoAssignConfig As String, ByVal attaches As AttachmentCollection, _
            ByVal members As ProjectMemberCollection, ByVal categs As CategoryCollection, ByVal bugAssigneeID As Integer, _
            ByVal reqAssigneeID As Integer, ByVal expenses As ExpenseCollection, ByVal payments As PaymentCollection, _
            ByVal loggedUser As User, ByVal percentCompleted As Integer, ByVal priority As Integer, ByVal bugCategoryName As String, _
            ByVal reqCategoryName As String, Optional ByVal isCopy As Boolean = False, Optional ByVal oldProjID As Integer = 0, _
            Optional ByVal custId As Integer = 0, Optional ByVal customFields As Hashtable = Nothing) As Project
        Try
            Dim project As New Project()
            With project
                .Name = name
                .Description = description
                ' CDate parses with the current culture; an empty string stores Nothing, which is
                ' the default value of the date property.
                If estCompletionDate <> "" Then
                    .EstCompletionDate = CDate(estCompletionDate)
                Else
                    .EstCompletionDate = Nothing
                End If
                ' An empty duration is stored as -1 rather than left unset; the same rule appears
                ' in UpdateProject.
                If estDuration <> "" Then
                    .EstDuration = CDec(estDuration)
                Else
                    .EstDuration = -1
                End If

                .StatusNumber = statusNum
                .AutoAssignConfig = autoAssignConfig
                .BillingType = billingType
                .Amount = amount
                .PercentCompleted = percentCompleted
                .Priority = CType(priority, Project.ProjectPriorityEnum)
                If custId = 0 Then
                    .CustomerID = 0
                Else
                    .CustomerID = custId
                End If
            End With
            ' Called after the With block, so the auto-assign user IDs are set on a project whose
            ' other fields are already filled in.
            project.SetAutoAssignUserID(bugAssigneeID, reqAssigneeID)

            If Not customFields Is Nothing Then
                ' Each Hashtable key is used as a custom field name, and its value is written
                ' through the Entity view of the project.
                For Each sCustomFieldName As String In customFields.Keys
                    CType(project, Entity).CustomFieldByName(sCustomFieldName) = customFields(sCustomFieldName)
                Next
            End If

            ' Raised after the custom fields are filled and before the save, so handlers see the
            ' complete entity and can still change it before it is stored.
            RaiseEvent OnSaveCustomFields(project)

            ' The project must save as a new row; the steps after this read project.ProjectID to
            ' tie the child rows to it.
            If Mapper.Save(project) <> MapperBase.SaveResultEnum.Insert Then
                Throw New ProjectServiceException()
            End If

            If Not attaches Is Nothing Then
                AttachmentService.SaveAttachments(attaches, project, loggedUser)
            End If

            Dim member As ProjectMember
            ' Unlike attaches, expenses and payments, members has no Nothing check; Nothing here
            ' raises an exception that the Catch block below wraps.
            For Each member In CType(members, ArrayList)
                member.ProjectID = project.ProjectID
                If MapperRegistry.GetMapper(GetType(ProjectMember)).Save(member) <> MapperBase.SaveResultEnum.Insert Then
                    Throw New ProjectServiceException()
                End If
            Next

            ' this object receives newly created category which will be default bug category
            Dim buggerCat As Category = Nothing
            ' this object receives newly created category which will be default req category
            Dim reqCat As Category = Nothing

            ' when this sub is called by the wizard, all the default one should be created.
            If categs Is Nothing Then
                ' With no categories supplied, the defaults come from the stored procedure; each
                ' row must provide Abbreviation, Name and EstDuration in convertible types.
                Dim categories As DataSet = StorageProxy.Storage.ExecuteCommand("sp_GetDefaultCategories")
                categs = New CategoryCollection()
                Dim row As DataRow
                For Each row In categories.Tables(0).Rows
                    categs.Add(New Category(CType(row("Abbreviation"), String), CType(row("Name"), String), CType(row("EstDuration"), Decimal)))
                Next
            End If

            '2. Find out which category should be related to Bugs and which one should be related to Reqs
            Dim categ As Category
            ' A match is made by exact name; when several categories share a name the last one
            ' wins, and one category may serve as both the bug and the request category.
            For Each categ In CType(categs, ArrayList)
                If categ.Name = bugCategoryName Then
                    buggerCat = categ
                End If

                If categ.Name = reqCategoryName Then
                    reqCat = categ
                End If
            Next

            'save all categories
            Dim categ1 As Category
            ' Each category gets the new project's ID and must save as Insert, which is why
            ' DuplicateProject clears CategoryID beforehand.
            For Each categ1 In CType(categs, ArrayList)
                categ1.ProjectID = project.ProjectID

                If CategoryService.Mapper.Save(categ1) <> MapperBase.SaveResultEnum.Insert Then
                    Throw New ProjectServiceException()
                End If
            Next
            ' With no name match, the first category is used; with an empty list, an unsaved new
            ' Category supplies the ID.
            If buggerCat Is Nothing Then
                buggerCat = If(categs.Count > 0, CType(categs(0), Category), New Category())
            End If

            If reqCat Is Nothing Then
                reqCat = If(categs.Count > 0, CType(categs(0), Category), New Category())
            End If
            ' These IDs are read only after the categories have been saved, so they hold the
            ' stored keys passed on to UpdateCategoriesForBugsAndReqs.
            project.BugCategoryID = buggerCat.CategoryID
            project.ReqCategoryID = reqCat.CategoryID

            '4. Update all its reqs* and bugs* categoryID with those two Categories.
            ProjectService.Mapper.UpdateCategoriesForBugsAndReqs(project.BugCategoryID, project.ReqCategoryID, project)

            Dim mapperExpense As Solvetix.Core.Mapping.MapperBase = Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Expense))
            If Not expenses Is Nothing Then
                Dim exp As Expense
                For Each exp In CType(expenses, ArrayList)
                    exp.ProjectID = project.ProjectID
                    If mapperExpense.Save(exp) <> Solvetix.Core.Mapping.MapperBase.SaveResultEnum.Insert Then
                        Throw New ProjectServiceException()
                    End If
                Next
            End If

            Dim mapperPayment As Solvetix.Core.Mapping.MapperBase = MapperRegistry.GetMapper(GetType(Payment))
            If Not payments Is Nothing Then
                Dim pmnt As Payment
                For Each pmnt In CType(payments, ArrayList)
                    pmnt.ProjectID = project.ProjectID
                    If mapperPayment.Save(pmnt) <> MapperBase.SaveResultEnum.Insert Then
                        Throw New ProjectServiceException()
                    End If
                Next
            End If
            Dim cname As IResourceProvider = Configuration.ResourceProvider

            ' Records one creation entry, using the resource text for a new project and the
            ' logged-in user in both user positions, so loggedUser must not be Nothing.
            WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Add, 0, cname.GetResourceString("wfl_NewProject"), loggedUser.UserID, loggedUser.UserID)
            ' The cache is cleared only after every save has succeeded, so readers pick up the new
            ' project and its children.
            Configuration.CacheProvider.CleanupCachedItems()

            Return project
        Catch ex As Exception
            ' Every exception, including a ProjectServiceException thrown above, is wrapped in a
            ' new ProjectServiceException built from it.
            Throw New ProjectServiceException(ex)
        End Try

    End Function

    ''' <summary>
    ''' Makes the stored rows match newCol. An entity whose ID has no match in oldCol must save
    ''' as Insert, a matched one as Update, and any other result throws. Old entities missing
    ''' from newCol are deleted afterwards. Example: old IDs 1,2 and new IDs 2,5 give 2 updated,
    ''' 5 created and 1 deleted. Neither collection may be Nothing.
    ''' </summary>
    Public Shared Sub SyncCollection(ByRef oldCol As EntityCollection, _
                                    ByRef newCol As EntityCollection, _
                                    ByVal entityMapper As MapperBase)
        Dim i As Integer
        For Each ent As Entity In CType(newCol, ArrayList)
            Dim oldEnt As Entity
            oldEnt = CType(oldCol.FindByID(ent.ID), Entity)
            If oldEnt Is Nothing Then
                If entityMapper.Save(ent) <> MapperBase.SaveResultEnum.Insert Then
                    Throw New ProjectServiceException()
                End If
            Else
                If entityMapper.Save(ent) <> MapperBase.SaveResultEnum.Update Then
                    Throw New ProjectServiceException()
                End If
            End If
        Next
        For i = 0 To CType(oldCol, ArrayList).Count - 1
            If newCol.FindByID(CType(oldCol(i), Entity).ID) Is Nothing Then
                If entityMapper.Delete(CType(oldCol(i), Entity)) = False Then
                    Throw New ProjectServiceException()
                End If
            End If
        Next
    End Sub

    'name, estCompletionDate, estDuration, statusNum, autoAssignConfig, billingType, amount 
    Public Shared Function UpdateProject(ByVal loggedUser As User, _
                                        ByVal prjID As Integer, ByVal name As String, _
                                        ByVal description As String, ByVal estCompletionDate As String, _
                                        ByVal estDuration As String, ByVal statusNum As Integer, _
                                        ByVal autoAssignConfig As String, _
                                        ByVal billingType As Project.BillingTypeEnum, _
                                        ByVal amount As Decimal, ByVal attaches As AttachmentCollection, _
                                        ByVal members As ProjectMemberCollection, _
                                        ByVal categs As CategoryCollection, _
                                        ByVal bugAssigneeID As Integer, _
                                        ByVal reqAssigneeID As Integer, _
                                        ByVal expenses As ExpenseCollection, ByVal payments As PaymentCollection, _
                                        ByVal percentCompleted As String, _
                                        ByVal priority As Integer, ByVal bugCategoryName As String, _
                                        ByVal reqCategoryName As String, ByVal custId As Integer) As Project
        Dim project As Project
        Dim oldProject As Project
        Dim bugCatID As Integer
        Dim reqCatID As Integer
        Try
            ' If no project has this ID, the Clone call on the next line fails, and the Catch
            ' block wraps that failure.
            project = CType(Mapper.Find(prjID), Project)
            ' The clone is a snapshot taken before any edits; the workflow checks below compare
            ' against it to find which fields changed.
            oldProject = CType(project.Clone, Project)

            With project
                .Name = name
                .Description = description
                If estCompletionDate <> "" Then
                    .EstCompletionDate = CDate(estCompletionDate)
                Else
                    .EstCompletionDate = Nothing
                End If
                If estDuration <> "" Then
                    .EstDuration = CDec(estDuration)
                Else
                    .EstDuration = -1
                End If
                .StatusNumber = statusNum
                .AutoAssignConfig = autoAssignConfig
                .BillingType = billingType
                .Amount = amount
                ' An empty percentage keeps the stored value, whereas AddNewProject always takes
                ' the Integer it is given.
                If percentCompleted <> "" Then
                    .PercentCompleted = CType(percentCompleted, Integer)
                End If
                .Priority = CType(priority, Project.ProjectPriorityEnum)
                If custId = 0 Then
                    .CustomerID = 0
                Else
                    .CustomerID = custId
                End If
            End With

            project.SetAutoAssignUserID(bugAssigneeID, reqAssigneeID)

            Dim cname As IResourceProvider = Configuration.ResourceProvider
            'check workflow changes:
            If project.Attachments.Count < attaches.Count Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_AttachAdded"), loggedUser.UserID, loggedUser.UserID)
            ElseIf project.Attachments.Count > attaches.Count Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_AttachRemoved"), loggedUser.UserID, loggedUser.UserID)
            End If
            If project.StatusNumber <> oldProject.StatusNumber Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_StatusChanged") & "'" & project.StatusName & "'", loggedUser.UserID, loggedUser.UserID)
            End If
            If project.Priority <> oldProject.Priority Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_PriorityChanged"), loggedUser.UserID, loggedUser.UserID)
            End If
            If project.Description <> oldProject.Description Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_DescriptionChanged"), loggedUser.UserID, loggedUser.UserID)
            End If
            If project.Name <> oldProject.Name Then
                WorkflowService.AddWorkflowEntry(project, WorkflowEntry.ActionEnum.Update, 0, cname.GetResourceString("wfl_NameChanged"), loggedUser.UserID, loggedUser.UserID)
            End If

            RaiseEvent OnSaveCustomFields(project)

            ' An existing project must report Update; Insert here would mean the loaded record had
            ' no stored key.
            If Mapper.Save(project) <> MapperBase.SaveResultEnum.Update Then
                Throw New ProjectServiceException()
            End If
            AttachmentService.SaveAttachments(attaches, project, loggedUser)
            ' The loaded Members list is the old side and the caller's list the new side; members,
            ' expenses and payments must not be Nothing because SyncCollection enumerates them.
            SyncCollection(project.Members, members, MapperRegistry.GetMapper(GetType(ProjectMember)))

            ' Each starts as a blank Category, so when no incoming category matches the name, the
            ' blank category's Name is used for the ID lookup below.
            Dim buggerCat As Category = New Category()
            Dim reqCat As Category = New Category()
            Dim categ As Category
            For Each categ In CType(categs, ArrayList)
                If categ.Name = bugCategoryName Then
                    buggerCat = categ
                End If
                If categ.Name = reqCategoryName Then
                    reqCat = categ
                End If
            Next

            SyncCollection(project.Categories, categs, CategoryService.Mapper)

            ' After the sync, the in-memory category list is replaced by the caller's collection,
            ' so project.Categories matches what was just stored.
            CType(project.Categories, ArrayList).Clear()
            CType(project.Categories, ArrayList).InsertRange(0, categs)

            ' IDs are looked up by project and name after the sync, so newly inserted and existing
            ' categories are resolved the same way.
            bugCatID = CategoryService.Mapper.GetCategoryID(project.ProjectID, buggerCat.Name)
            reqCatID = CategoryService.Mapper.GetCategoryID(project.ProjectID, reqCat.Name)
            ProjectService.Mapper.UpdateCategoriesForBugsAndReqs(bugCatID, reqCatID, project)
            project.BugCategoryID = bugCatID
            project.ReqCategoryID = reqCatID

            SyncCollection(project.Expenses, expenses, MapperRegistry.GetMapper(GetType(Expense)))
            SyncCollection(project.Payments, payments, MapperRegistry.GetMapper(GetType(Payment)))
            ' Runs only when every sync has succeeded; an earlier failure jumps to the Catch block
            ' and skips the cleanup.
            Configuration.CacheProvider.CleanupCachedItems()
            Return project
        Catch ex As Exception
            Throw New ProjectServiceException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the project, then clears the cache and deletes the project's attachments using
    ''' parent type 4, the same value DuplicateProject uses when it reads project attachments.
    ''' </summary>
    Public Shared Sub RemoveProject(ByRef projID As Integer, ByVal loggedUser As User)
        Dim project As Project
        Try
            project = CType(Mapper.Find(projID), Project)
            If Mapper.Delete(project) Then
                Configuration.CacheProvider.CleanupCachedItems()
                AttachmentService.DeleteAttachments(projID, 4, loggedUser)
            Else
                Throw New ProjectServiceException
            End If
        Catch ex As Exception
            ' Only the exact ProjectServiceException type is rethrown as it is; any other
            ' exception, a subclass included, is wrapped.
            If (ex.GetType.Equals(GetType(ProjectServiceException))) Then
                Throw
            Else
                Throw New ProjectServiceException(ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns False when another project already has this name, ignoring case through ToLower.
    ''' exProjID excludes the project being edited, so renaming project 7 to its own name with
    ''' exProjID 7 still returns True.
    ''' </summary>
    Public Shared Function IsProjNameNotExist(ByVal projname As String, Optional ByVal exProjID As Integer = -1) As Boolean
        Dim projs As ProjectCollection = Mapper.GetProjects(True)
        Dim project As New Project()
        ' The shared project collection is locked while it is scanned; returning from inside the
        ' SyncLock still releases the lock.
        SyncLock projs.SyncRoot()
            For Each project In CType(projs, ArrayList)
                If project.Name.ToLower() = projname.ToLower() And project.ProjectID <> exProjID Then
                    Return False
                End If
            Next
        End SyncLock
        Return True
    End Function

    Public Shared Function RequestList(ByVal queryUser As User) As DataTable


        ' Only projects that PermissionService authorises for queryUser are requested from the
        ' mapper.
        Dim result As DataTable = Mapper.GetFilteredProjectListWithManagers(PermissionService.GetAuthorizedProjectList(queryUser))
        If Not queryUser.UserOptions.ShowCompletedPjs Then
            ' The filter is applied only to DefaultView and hides rows whose Status is 2; reading
            ' result.Rows directly still returns every row.
            result.DefaultView.RowFilter = "Status <> 2"
        End If
        result.TableName = "TT_Projects"
        Return result
    End Function
    ''' <summary>
    ''' Unlike RequestList, this passes the ShowCompletedPjs option to the mapper instead of
    ''' filtering the returned table.
    ''' </summary>
    Public Shared Function TGRequestList(ByVal queryUser As User) As DataTable
        Return Mapper.TGGetFilteredProjectList(PermissionService.GetAuthorizedProjectList(queryUser), queryUser.UserOptions.ShowCompletedPjs)
    End Function

    Public Shared Sub DuplicateProject(ByVal curUser As User, ByVal projID As Integer, ByVal projName As String)
        ' Resets this thread's flag, so a notification failure from an earlier duplication on the
        ' same thread is not rethrown here.
        IsNotificationError = False
        'get the project to be duplicated
        Dim projOld As Project = CType(ProjectService.Mapper.Find(projID), Project)
        'get its members
        Dim pmOld As ProjectMemberCollection = projOld.Members
        Dim pmNew As New ProjectMemberCollection
        For Each pm As ProjectMember In CType(pmOld, ArrayList)
            ' MemberID is cleared on the source project's own member objects so AddNewProject
            ' saves them as new rows. It requires Insert for every member.
            pm.MemberID = 0
            pmNew.Add(pm)
        Next
        Dim attachColOld As AttachmentCollection
        ' Reads the source project's attachments using parent type 4, the same value RemoveProject
        ' uses for project attachments.
        attachColOld = AttachmentService.Mapper.GetAttachments(projOld.ProjectID, 4)
        Dim attachColNew As New AttachmentCollection()
        For Each attach As Attachment In CType(attachColOld, ArrayList)
            Dim attachNew As New Attachment()
            attachNew.FileName = attach.FileName
            attachNew.ParType = 4
            attachNew.Size = attach.Size
            attachNew.TempFileName = attach.TempFileName
            attachNew.Type = attach.Type
            ' TempFileName is rebuilt from the source project's folder, replacing the value copied
            ' two lines above.
            attachNew.TempFileName = Configuration.RootFolder & "projects\" & projID & "\" & attach.FileName & ".12345"
            ' With the "db" upload mode, the content comes from the stored bytes; otherwise the
            ' file is read from the source project's folder under RootFolder.
            If Configuration.UploadMode = "db" Then
                Attachment.ReadFile(attach.FileContents, attachNew)
            Else
                Attachment.ReadFile(Configuration.RootFolder & "projects\" & projID & "\" & attach.FileName, attachNew)
            End If
            attachColNew.Add(attachNew)
        Next
        'get projects' categories
        Dim categsOld As CategoryCollection = projOld.Categories
        Dim categsNew As New CategoryCollection
        For Each categ As Category In CType(categsOld, ArrayList)
            ' CategoryID is cleared for the same reason: AddNewProject throws unless each
            ' category save returns Insert.
            categ.CategoryID = 0
            categsNew.Add(categ)
        Next

        ' Create Hash Table for storing Custom Fields
        Dim htCustomFields As New System.Collections.Hashtable
        ' Iterate Over Custom Fields
        For Each SingleFieldDsc As FieldDesc In MDService.GetFieldsList(projOld.MDEntityID)
            ' Put Custom Field to Hash Table
            htCustomFields.Item(SingleFieldDsc.FieldName) = CType(projOld, Entity).CustomFieldByName(SingleFieldDsc.FieldName)
        Next

        ' Save project
        Dim projNew As Project = ProjectService.AddNewProject(projName, projOld.Description, CStr(projOld.EstCompletionDate), CStr(projOld.EstDuration), projOld.BillingType, _
        projOld.Amount, projOld.StatusNumber, projOld.AutoAssignConfig, attachColNew, pmNew, _
         categsNew, projOld.BugAssigneeID, projOld.ReqAssigneeID, New ExpenseCollection(), New PaymentCollection, _
         curUser, projOld.PercentCompleted, projOld.Priority, CType(CategoryService.Mapper.Find(projOld.BugCategoryID), Category).Name, CType(CategoryService.Mapper.Find(projOld.ReqCategoryID), Category).Name, True, _
         projID, projOld.CustomerID, htCustomFields)

        'get Tasks from projOld and create them in proj
        Dim dtTasks As DataTable = TaskService.Mapper.GetAllTasks
        Dim pk(1) As DataColumn
        pk(0) = dtTasks.Columns("TaskID")
        dtTasks.PrimaryKey = pk
        ' dtTasks holds every task, so only rows of the source project are copied into dtPrjTasks,
        ' a schema-only clone filled by ImportRow. SaveChildRows searches that smaller table for
        ' children.
        Dim drTemp() As DataRow = dtTasks.Select("ProjectID=" & projOld.ProjectID)
        Dim dtPrjTasks As New DataTable() 'this DT contains the tasks from the projOld
        dtPrjTasks = dtTasks.Clone
        Dim i As Integer
        For i = 0 To drTemp.Length - 1
            dtPrjTasks.ImportRow(drTemp(i))
        Next
        Dim drParents() As DataRow = dtTasks.Select("ParentID=0 and ProjectID=" & projOld.ProjectID) 'get all Parents first
        ' Maps each source TaskID to the ID of its copy, so children can be attached to the copied
        ' parent.
        Dim htOldNew As New Hashtable
        ' Despite its name, this holds the new project's categories; tasks are matched to them by
        ' category name.
        Dim projCategsOld As CategoryCollection = CategoryService.Mapper.GetCategories(projNew.ProjectID)
        For i = 0 To drParents.Length - 1
            Dim tskNew As New Task
            Dim catOld = CType(CategoryService.Mapper.Find(drParents(i)("CategoryID")), Category)
            Dim catNew As Category = Nothing
            For Each categTemp As Category In CType(projCategsOld, ArrayList)
                If catOld.Name = categTemp.Name Then
                    catNew = categTemp
                End If
            Next
            'get task attachments
            attachColOld = AttachmentService.Mapper.GetAttachments(CInt(drParents(i)("TaskID")), Convert.ToInt32(1))
            ' The collection passed to AddNewProject is reused for each parent task and cleared
            ' first, so each task gets only its own files.
            attachColNew.Clear()
            ' Every row in drParents was selected by projOld.ProjectID, so this resolves to the
            ' source project's ID, and the paths below read from the source project's task
            ' folders.
            Dim prjNewID As Integer = (CType(ProjectService.Mapper.Find(drParents(i)("ProjectID")), Project)).ProjectID
            For Each attach As Attachment In CType(attachColOld, ArrayList)
                Dim attachNew As New Attachment()
                attachNew.FileName = attach.FileName
                attachNew.ParType = 1
                attachNew.Size = attach.Size
                attachNew.TempFileName = attach.TempFileName
                attachNew.Type = attach.Type
                attachNew.TempFileName = Configuration.RootFolder & "projects\" & prjNewID & "\tasks\" & drParents(i)("TaskID") & "\" & attach.FileName & ".12345"
                If Configuration.UploadMode = "db" Then
                    Attachment.ReadFile(attach.FileContents, attachNew)
                Else
                    Attachment.ReadFile(Configuration.RootFolder & "projects\" & prjNewID & "\tasks\" & drParents(i)("TaskID") & "\" & attach.FileName, attachNew)
                End If
                attachColNew.Add(attachNew)
            Next

            ' A category missing from the new project is created from the old one's name,
            ' abbreviation and duration and added to the list, so later tasks with that category
            ' reuse it.
            If catNew Is Nothing Then
                catNew = New Category
                catNew.Name = catOld.Name
                catNew.Abbreviation = catOld.Abbreviation
                catNew.EstDuration = catOld.EstDuration
                catNew.ProjectID = projNew.ProjectID
                CategoryService.Mapper.Save(catNew)
                projCategsOld.Add(catNew)
            End If
            Try
                ' IIf evaluates both branches, and DBNull values become empty strings; a parent of
                ' 0 makes the copy a top-level task, and New Integer(-1) {} passes an empty array.
                tskNew = TaskService.AddNewTask(curUser, IIf(drParents(i)("Description").GetType.Equals(GetType(System.DBNull)), "", drParents(i)("Description")), _
                IIf(drParents(i)("Title").GetType.Equals(GetType(System.DBNull)), "", drParents(i)("Title")), _
                IIf(drParents(i)("EstCompletionDate").GetType.Equals(GetType(System.DBNull)), "", drParents(i)("EstCompletionDate")), _
                IIf(drParents(i)("EstDuration").GetType.Equals(GetType(System.DBNull)), "", drParents(i)("EstDuration")), _
                CInt(projNew.ProjectID), 0, drParents(i)("Status"), catNew.CategoryID, New Integer(-1) {}, attachColNew, drParents(i)("Billable"), CInt(drParents(i)("BillType")), CDec(drParents(i)("Amount")), _
                IIf(drParents(i)("StartDate").GetType.Equals(GetType(System.DBNull)), "", drParents(i)("StartDate")), _
                drParents(i)("PercentCompleted"), drParents(i)("Priority"), True, CType(Nothing, ZalteRex.Templates.NotificationException), _
                drParents(i)("TaskType"))
            Catch ex As NotificationException
                ' A NotificationException does not stop the copy: the flag and the latest
                ' exception are stored, and the loop carries on with the remaining tasks.
                IsNotificationError = True
                caughtEx = ex
            End Try
            ' If AddNewTask threw, tskNew is still the empty Task created above, and its TaskID is
            ' what gets recorded for this row.
            htOldNew.Add(drParents(i)("TaskID"), tskNew.TaskID)
            SaveChildRows(dtPrjTasks, htOldNew, drParents(i), projCategsOld, projNew, curUser)
        Next

        If IsNotificationError = True Then
            ' Only the last NotificationException caught on this thread is rethrown, and only
            ' after every task has been attempted.
            Throw caughtEx
        End If
    End Sub
    ''' <summary>
    ''' Depth-first copy of the children of parTask: each child is created under the copied parent
    ''' found in ht, then this method recurses into that child, so recursion depth follows the task
    ''' tree depth.
    ''' </summary>
    Private Shared Sub SaveChildRows(ByRef dtNew As DataTable, ByRef ht As Hashtable, ByVal parTask As DataRow, ByVal catcoll As CategoryCollection, ByVal projNew As Project, ByVal curUser As User)
        'get tasks from projOld/dtNew to be created in proj
        Dim drTaskTemp() As DataRow = dtNew.Select("ParentID = " & parTask("TaskID"))
        For i As Integer = 0 To drTaskTemp.Length - 1
            Dim catOld As Category = CType(CategoryService.Mapper.Find(drTaskTemp(i)("CategoryID")), Category)
            Dim catNew As Category = Nothing
            ' catcoll is the same list the caller uses, so a category created in a deeper call is
            ' found by later siblings and ancestors.
            For Each cat As Category In CType(catcoll, ArrayList)
                If catOld.Name = cat.Name Then
                    catNew = cat
                End If
            Next
            Dim attachColOld As AttachmentCollection
            attachColOld = AttachmentService.Mapper.GetAttachments(CInt(drTaskTemp(i)("TaskID")), CInt(1))
            Dim prjNewID As Integer = (CType(ProjectService.Mapper.Find(drTaskTemp(i)("ProjectID")), Project)).ProjectID
            Dim attachColNew As New AttachmentCollection()
            For Each attach As Attachment In CType(attachColOld, ArrayList)
                Dim attachNew As New Attachment()
                attachNew.FileName = attach.FileName
                attachNew.ParType = 1
                attachNew.Size = attach.Size
                attachNew.TempFileName = attach.TempFileName
                attachNew.Type = attach.Type
                attachNew.TempFileName = "" & Configuration.RootFolder & "projects\" & prjNewID & "\tasks\" & drTaskTemp(i)("TaskID") & "\" & attach.FileName & ".12345"
                If Configuration.UploadMode = "db" Then
                    Attachment.ReadFile(attach.FileContents, attachNew)
                Else
                    Attachment.ReadFile(Configuration.RootFolder & "projects\" & prjNewID & "\tasks\" & drTaskTemp(i)("TaskID") & "\" & attach.FileName, attachNew)
                End If
                attachColNew.Add(attachNew)
            Next

            If catNew Is Nothing Then
                catNew = New Category
                catNew.Name = catOld.Name
                catNew.Abbreviation = catOld.Abbreviation
                catNew.EstDuration = catOld.EstDuration
                catNew.ProjectID = projNew.ProjectID
                CategoryService.Mapper.Save(catNew)
                catcoll.Add(catNew)
            End If
            Dim tskNew As New Task
            Try
                tskNew = TaskService.AddNewTask(curUser, IIf(drTaskTemp(i)("Description").GetType.Equals(GetType(System.DBNull)), "", drTaskTemp(i)("Description")), _
                IIf(drTaskTemp(i)("Title").GetType.Equals(GetType(System.DBNull)), "", drTaskTemp(i)("Title")), _
                IIf(drTaskTemp(i)("EstCompletionDate").GetType.Equals(GetType(System.DBNull)), "", drTaskTemp(i)("EstCompletionDate")), _
                IIf(drTaskTemp(i)("EstDuration").GetType.Equals(GetType(System.DBNull)), "", drTaskTemp(i)("EstDuration")), _
                CInt(projNew.ProjectID), CInt(ht(parTask("TaskID"))), drTaskTemp(i)("Status"), catNew.CategoryID, New Integer(-1) {}, attachColNew, drTaskTemp(i)("Billable"), CInt(drTaskTemp(i)("BillType")), CDec(drTaskTemp(i)("Amount")), _
                IIf(drTaskTemp(i)("StartDate").GetType.Equals(GetType(System.DBNull)), "", drTaskTemp(i)("StartDate")), _
                 drTaskTemp(i)("PercentCompleted"), drTaskTemp(i)("Priority"), True, CType(Nothing, ZalteRex.Templates.NotificationException), drTaskTemp(i)("TaskType"))
            Catch ex As NotificationException
                ' Sets the same thread-static flag and field as DuplicateProject, so a failure
                ' deep in the tree still reaches its final rethrow.
                IsNotificationError = True
                caughtEx = ex
            End Try
            ' Hashtable.Add throws on a duplicate key; TaskID is the primary key of the source
            ' rows, so each source task is added once.
            ht.Add(drTaskTemp(i)("TaskID"), tskNew.TaskID)
            SaveChildRows(dtNew, ht, drTaskTemp(i), catcoll, projNew, curUser)
        Next
    End Sub

    ''' <summary>
    ''' ThreadStatic gives each thread its own copy, initialised to the default value;
    ''' DuplicateProject resets only the flag, not caughtEx.
    ''' </summary>
    <System.ThreadStatic()> Private Shared IsNotificationError As Boolean
    <System.ThreadStatic()> Private Shared caughtEx As Exception
    ''' <summary>
    ''' A Shared event, so handlers attached once receive the projects from every AddNewProject and
    ''' UpdateProject call, just before each save.
    ''' </summary>
    Public Shared Event OnSaveCustomFields(ByVal obj As Entity)
End Class
