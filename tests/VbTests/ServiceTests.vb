Imports System.IO
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports Config = ZalteRex.Common.Configuration

''' <summary>The business services' jobs through the running data path, called as the pages call them.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class ServiceTests
    Implements IDisposable
    ''' <summary>
    ''' Sends bugs and requests to user 0 in the auto-assign settings.
    ''' </summary>
    Private Const AutoAssignXml As String = "<autoassign><bugs userID=""0"" /><requests userID=""0"" /></autoassign>"
    Private ReadOnly Admin As User

    ''' <summary>
    ''' Runs once, before the first test of the class creates its instance, so every project and
    ''' task saved here sees the custom fields already set up.
    ''' </summary>
    Shared Sub New()
        ' As the application's start does: custom fields live in TT_Projects and TT_Tasks.
        ZalteRex.Common.Tools._hack_InitCustomFields()
    End Sub

    Public Sub New()
        DataFixture.Ensure()
        ' The pages call the services inside a request (the cache provider is the request's).
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/", ""), New System.Web.HttpResponse(New StringWriter()))
        ' Read per instance after the fixture runs; user 1 is the acting user for every service
        ' call.
        Admin = CType(UserService.Mapper.Find(1), User)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Web.HttpContext.Current = Nothing
    End Sub

    Private Shared Function Unique(prefix As String) As String
        ' For example, Unique("Prj") gives "Prj 1a2b3c4d": the prefix, a space, and eight hex
        ' digits.
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' As the project page makes it: its creator the only member, as project manager (role 2).
    Private Function NewProject(Optional bugAssignee As Integer = 0, Optional members As ProjectMemberCollection = Nothing, Optional bugCategory As String = "Troubleshooting") As Project
        Dim creator As New ProjectMember() With {.UserID = Admin.UserID, .RoleID = 2}
        ' The member's rights are copied from its role's PermissionXML, as they would be for a new
        ' member with default rights.
        creator.PermissionXML = creator.Role.PermissionXML
        ' If members is given, the creator is not added, so that list is the whole membership.
        ' bugCategory names the category that bugs are filed into.
        Return ProjectService.AddNewProject(Unique("Prj"), "d", "", "", Project.BillingTypeEnum.ResourceHourly, 0, 1, AutoAssignXml, Nothing,
            If(members, New ProjectMemberCollection() From {creator}), Nothing, bugAssignee, 0, Nothing, Nothing, Admin, 0, 2, bugCategory, "Development")
    End Function

    Private Function NewTask(prj As Project, title As String, Optional parentID As Integer = 0, Optional attaches As AttachmentCollection = Nothing) As Task
        ' Every task is assigned to user 1 and filed in the project's first category; a parentID
        ' of 0 makes it top-level.
        Return TaskService.AddNewTask(Admin, "descr " & title, title, "", "", prj.ProjectID, parentID, TaskStatus.DefaultStatuses.Available,
            CType(prj.Categories(0), Category).CategoryID, New Integer() {1}, attaches, True, Task.BillingTypeEnum.None, 0D, "", 0, 2)
    End Function

    Private Shared Function Titles(prj As Project) As String
        Dim list As New Collections.Generic.List(Of String)
        ' Filters the task table to the project and sorts by TaskID, so titles come in creation
        ' order.
        For Each row As DataRow In TaskService.Mapper.GetAllTasks().Select("ProjectID = " & prj.ProjectID, "TaskID")
            ' A subtask is written as "title<parent title", for example "Child<Parent"; the
            ' parent's title comes from the mapper.
            list.Add(CStr(row("Title")) & If(CInt(row("ParentID")) = 0, "", "<" & CStr(CType(TaskService.Mapper.Find(row("ParentID")), Task).Title)))
        Next
        ' Comma-joined; a project with no tasks gives "".
        Return String.Join(",", list)
    End Function

#Region "Projects and tasks"
    <Fact>
    Public Sub ProjectIsAddedUpdatedAndRemoved()
        Dim prj = NewProject()
        Dim stored = CType(ProjectService.Mapper.Find(prj.ProjectID), Project)
        Assert.Equal(prj.Name, stored.Name)
        ' A new project gets three categories.
        Assert.Equal(3, stored.Categories.Count)
        Dim newName = Unique("Renamed")
        ProjectService.UpdateProject(Admin, prj.ProjectID, newName, "d2", "", "", 1, AutoAssignXml, Project.BillingTypeEnum.ResourceHourly, 0,
            New AttachmentCollection(), stored.Members, stored.Categories, 0, 0, stored.Expenses, stored.Payments, "10", 2, "Troubleshooting", "Development", 0)
        ' The "10" string passed to the update is read back as PercentCompleted 10.
        Assert.Equal(10, CType(ProjectService.Mapper.Find(prj.ProjectID), Project).PercentCompleted)
        Assert.False(ProjectService.IsProjNameNotExist(newName))
        ProjectService.RemoveProject(prj.ProjectID, Admin)
        ' After removal, the name counts as free again.
        Assert.True(ProjectService.IsProjNameNotExist(newName))
        ' A bug category name that matches none of the categories falls back to the first one.
        Assert.NotEqual(0, CType(ProjectService.Mapper.Find(NewProject(bugCategory:="No such").ProjectID), Project).BugCategoryID)
    End Sub

    <Fact>
    Public Sub TaskWithSubtasksIsAddedAndRemoved()
        Dim prj = NewProject()
        Dim parent = NewTask(prj, "Parent")
        Dim child = NewTask(prj, "Child", parent.TaskID)
        ' Sorted by ID, so the parent comes before the child.
        Assert.Equal("Parent,Child<Parent", Titles(prj))
        ' NewTask assigns user 1, so the child has exactly one assignee.
        Assert.Equal(1, CType(TaskService.Mapper.Find(child.TaskID), Task).Assignees.Count)
        TaskService.RemoveTask(Admin, CType(TaskService.Mapper.Find(parent.TaskID), Task))
        ' Removing the parent also removes its subtask, leaving no titles.
        Assert.Equal("", Titles(prj))
    End Sub

    <Fact>
    Public Sub TaskListReadOnAProjectShowsTasksAddedLater()
        Dim prj = NewProject()
        Assert.Equal(0, prj.Tasks.Count)
        NewTask(prj, "First")
        ' The same Project object shows the task added after its first read.
        Assert.Equal(1, prj.Tasks.Count)
    End Sub

    <Fact>
    Public Sub TimeEntryIsAddedAndSetsTaskProgress()
        Dim prj = NewProject()
        Dim t = NewTask(prj, "Timed")
        ' Logs 2.5 hours with 40 as the progress, which becomes the task's PercentCompleted.
        Dim te = TimeEntryService.AddTimeEntry(Admin.UserID, prj.ProjectID, t.TaskID, "worked", Date.Today, 2.5D, 40)
        Dim stored = CType(TimeEntryService.Mapper.Find(te.EntryLogID), TimeEntry)
        Assert.Equal(2.5D, stored.Duration)
        Assert.Equal(40, CType(TaskService.Mapper.Find(t.TaskID), Task).PercentCompleted)
        TimeEntryService.UpdateTimeEntry(te.EntryLogID, prj.ProjectID, t.TaskID, "worked more", Date.Today, 3D, False)
        Assert.Equal(3D, CType(TimeEntryService.Mapper.Find(te.EntryLogID), TimeEntry).Duration)
        TimeEntryService.RemoveTimeEntry(te.EntryLogID)
        ' Once the entry is removed, the task can be deleted again; RemovalIsRefusedWhileInUse
        ' shows that an entry blocks deletion.
        Assert.True(TaskService.CanDelete(t))
    End Sub

    <Fact>
    Public Sub TasksAreCopiedWithSubtasksToAnotherProject()
        Dim src = NewProject()
        Dim parent = NewTask(src, "CopyMe")
        Dim child = NewTask(src, "Sub", parent.TaskID)
        Dim dest = NewProject()
        Dim failure As Exception = Nothing
        ' As the task grid posts the selection: the IDs, each followed by a comma.
        Dim ids = TaskService.CopyTasks(parent.TaskID & "," & child.TaskID & ",", dest.ProjectID, Admin, failure)
        Assert.Null(failure)
        Assert.Equal(2, ids.Count)
        ' The copied child is linked to the copied parent in the destination project.
        Assert.Equal("CopyMe,Sub<CopyMe", Titles(dest))
    End Sub

    <Fact>
    Public Sub MessageIsPostedOnATask()
        Dim prj = NewProject()
        Dim t = NewTask(prj, "Talk")
        Dim msg As New Message()
        msg.MessageText = Unique("hello") : msg.ParentID = t.TaskID : msg.ParentObjectType = Message.ParentTypeEnum.Task
        msg.PostDate = Now : msg.PostedByID = Admin.UserID : msg.ProjectID = prj.ProjectID
        MessageService.PostMessage(Admin, msg)
        Dim posted = MessageService.GetMessagesForProject(prj, Admin)
        Assert.Equal(1, posted.Count)
        ' PostMessage has filled in msg.MessageID, which is the key into the returned collection.
        Assert.Equal(msg.MessageText, posted(msg.MessageID).MessageText)
    End Sub
#End Region

#Region "Attachments"
    <Fact>
    Public Sub AttachmentIsSavedAndReadInDatabaseMode()
        Dim prj = NewProject()
        Dim att As New Attachment()
        att.FileName = "notes.txt" : att.Type = "text/plain" : att.Size = 5
        ' Size 5 matches the five bytes of "hello" passed to ReadFile.
        Attachment.ReadFile(Text.Encoding.ASCII.GetBytes("hello"), att)
        Dim t = NewTask(prj, "WithFile", 0, New AttachmentCollection() From {att})
        Dim stored = AttachmentService.Mapper.GetAttachments(t.TaskID, Attachment.ParentTypeEnum.Task)
        Assert.Equal(1, stored.Count)
        Assert.Equal("hello", Text.Encoding.ASCII.GetString(CType(stored(0), Attachment).FileContents))
        AttachmentService.RemoveAttachment(CType(stored(0), Attachment), Admin)
        Assert.Equal(0, AttachmentService.Mapper.GetAttachments(t.TaskID, Attachment.ParentTypeEnum.Task).Count)
    End Sub

    <Fact>
    Public Sub AttachmentIsSavedAndReadInFolderMode()
        ' Keeps the global settings so the Finally block can restore them for the other tests.
        Dim mode = Config.UploadMode, root = Config.RootFolder
        ' As the Uploading element sets them: mode "folder" and a folder that ends in a backslash.
        Config.UploadMode = "folder"
        ' A fresh root per run. The trailing backslash is needed because the paths below are built
        ' by plain concatenation.
        Config.RootFolder = Path.Combine(Path.GetTempPath(), "zxatt" & Guid.NewGuid().ToString("N")) & "\"
        Try
            Dim prj = NewProject()
            Dim t = NewTask(prj, "WithFolderFile")
            ' The upload control's temporary file: RootFolder, the file name and the session ID.
            Dim temp = Config.RootFolder & "plan.txt.sess1"
            Directory.CreateDirectory(Path.GetDirectoryName(temp))
            File.WriteAllText(temp, "folder data")
            Dim att As New Attachment()
            att.TempFileName = temp : att.FileName = "plan.txt" : att.Type = "text/plain" : att.Size = 11
            ' Saving moves the temporary upload into the attachment store, so the temporary file
            ' is gone afterwards.
            AttachmentService.SaveAttachments(New AttachmentCollection() From {att}, t, Admin)
            Assert.False(File.Exists(temp))
            Dim stored = CType(AttachmentService.Mapper.GetAttachments(t.TaskID, Attachment.ParentTypeEnum.Task)(0), Attachment)
            Dim read As New Attachment()
            ' The file sits under RootFolder, then projects, the project ID, tasks and the task
            ' ID, under its stored name; ReadFile returns True once it has read it.
            Assert.True(Attachment.ReadFile(Config.RootFolder & "projects\" & prj.ProjectID & "\tasks\" & t.TaskID & "\" & stored.FileName, read))
            Assert.Equal("folder data", Text.Encoding.ASCII.GetString(read.FileContents))
        Finally
            Config.UploadMode = mode : Config.RootFolder = root
        End Try
    End Sub
#End Region

#Region "Search, imports, reports, custom fields"
    <Fact>
    Public Sub SearchFindsProjectsAndTasksByText()
        Dim word = Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim prj = NewProject()
        NewTask(prj, "Find " & word)
        Dim found = SearchService.Find(Admin, word)
        ' Only the task title holds the random word, so exactly one row comes back, typed "Task".
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("Task", found.Rows(0)("ResType"))
        ' Restricting the search to projects finds the project by its unique name.
        Assert.Equal(1, SearchService.Find(Admin, prj.Name, SearchService.SearchTarget.Projects).Rows.Count)
    End Sub

    <Fact>
    Public Sub CsvImportAddsTasksWithSubtasks()
        Dim prj = NewProject()
        ' The second line's quoted field keeps its semicolon, and its ParentId 1 points at the
        ' first line's Id.
        Dim lines As New Hashtable From {{0, "1;Design;;4"}, {1, "2;""Build; test"";1;8"}}
        Dim columns As New Hashtable From {{"Id", "0"}, {"Name", "1"}, {"ParentId", "2"}, {"Duration", "3"}}
        ' columns maps each field name to its position in the split line.
        Dim imported = New CsvParser().ParseFile(lines.Values, columns)
        ' As the import page adds them: each task, then its subtasks under it.
        Dim add As Action(Of Hashtable, Integer) = Nothing
        add = Sub(tasks, parentID)
                  For Each item As ImportTask In tasks.Values
                      Dim t = TaskService.AddNewTask(Admin, item.Name, item.Name, "", CStr(item.Duration), prj.ProjectID, parentID, 1,
                          CType(prj.Categories(0), Category).CategoryID, New Integer() {1}, New AttachmentCollection(), False, Task.BillingTypeEnum.None, 0, "", 0, 2, False)
                      add(item.Tasks, t.TaskID)
                  Next
              End Sub
        add(imported.Tasks, 0)
        ' "Build; test" survives the split whole and sits under Design.
        Assert.Equal("Design,Build; test<Design", Titles(prj))
    End Sub

    <Fact>
    Public Sub CustomReportReturnsTheTasksDataSource()
        Dim prj = NewProject()
        Dim title = Unique("Reported")
        NewTask(prj, title)
        Dim ds As ReportGenerator.Entities.Datasource = Nothing
        For Each d As ReportGenerator.Entities.Datasource In ReportGenerator.Operations.DatasourceService.Mapper.GetList()
            ' If no data source has InternalID "tasks", ds stays Nothing and the next use throws.
            If d.InternalID = "tasks" Then ds = d
        Next
        Dim templ = CType(ReportGenerator.Operations.TemplateService.Mapper.CreateObject(), ReportGenerator.Entities.Template)
        templ.Name = Unique("Report") : templ.DatasourceID = ds.DatasourceID
        ReportGenerator.Operations.TemplateService.Mapper.Save(templ)
        ' The template gets one field for each field of the data source.
        For Each f As ReportGenerator.Entities.DatasourceField In ds.Fields
            Dim tf As New ReportGenerator.Entities.TemplateField(f)
            tf.TemplateID = templ.TemplateID
            ReportGenerator.Operations.TemplateService.FieldsMapper.Save(tf)
        Next
        ' Re-read so the template carries the fields just saved.
        templ = CType(ReportGenerator.Operations.TemplateService.Mapper.Find(templ.TemplateID), ReportGenerator.Entities.Template)
        Dim data = CType(CustomReportService.GetReportData(templ, Admin), DataView)
        ' The title holds only letters, digits and spaces, so quoting it in the Select filter
        ' works.
        Assert.Equal(1, data.Table.Select("Title = '" & title & "'").Length)
        Assert.Equal("TaskID", data.Table.Columns(0).ColumnName)
    End Sub

    <Fact>
    Public Sub CustomFieldIsAddedToProjectsAndDropped()
        ' Adds a text field to the Project entity.
        Dim fd = CustomFieldsService.AddNew(Entity.EntityEnum.Project, Unique("Colour"), Solvetix.Core.Metadata.DataTypeEnum.Text)
        Dim prj = ProjectService.AddNewProject(Unique("Prj"), "d", "", "", Project.BillingTypeEnum.ResourceHourly, 0, 1, AutoAssignXml, Nothing,
            New ProjectMemberCollection(), Nothing, 0, 0, Nothing, Nothing, Admin, 0, 2, "Troubleshooting", "Development", customFields:=New Hashtable From {{fd.FieldName, "blue"}})
        ' Flushes cached Project objects so the Find below reads the saved value from storage.
        Solvetix.Core.Mapping.MapperRegistry.FlushObjects(GetType(Project))
        Assert.Equal("blue", CType(ProjectService.Mapper.Find(prj.ProjectID), Entity).CustomFieldByName(fd.FieldName))
        CustomFieldsService.Delete(fd.FieldID)
        ' After deletion, the field is no longer in the Project metadata.
        For Each f As Solvetix.Core.Metadata.FieldDesc In Solvetix.Core.Metadata.MDService.GetFieldsList(CInt(Entity.EntityEnum.Project))
            Assert.NotEqual(fd.FieldName, f.FieldName)
        Next
    End Sub
#End Region

#Region "Rules"
    <Fact>
    Public Sub BugIsAutoAssignedToTheProjectsBugAssignee()
        Dim prj = NewProject(bugAssignee:=1)
        Dim bare = NewProject()
        ' AutoAssign succeeds only for the project that has a bug assignee.
        Assert.True(ProjectService.AutoAssign(Admin, New Task(), prj))
        Assert.False(ProjectService.AutoAssign(Admin, New Task(), bare))
        ' This overload takes a project name and a user name, and returns True for both projects
        ' even though only one auto-assigns.
        Assert.True(TaskService.AddNewTask(Task.TaskTypeEnum.Bug, prj.Name, Admin.UserName, "Crash", "by mail"))
        Assert.True(TaskService.AddNewTask(Task.TaskTypeEnum.Bug, bare.Name, Admin.UserName, "Crash", "by mail"))
        Assert.Equal(1, Bug(prj).Assignees.Count)
        Assert.Equal(0, Bug(bare).Assignees.Count)
    End Sub

    Private Shared Function Bug(prj As Project) As Task
        ' Takes the first task row of the project, with no sort; each project in that test holds
        ' just the one bug.
        Return CType(TaskService.Mapper.Find(TaskService.Mapper.GetAllTasks().Select("ProjectID = " & prj.ProjectID)(0)("TaskID")), Task)
    End Function

    <Fact>
    Public Sub CompletingATaskCompletesItsSubtasks()
        Dim prj = NewProject()
        Dim parent = NewTask(prj, "Done")
        Dim child = NewTask(prj, "DoneToo", parent.TaskID)
        NewTask(prj, "Deeper", child.TaskID)
        Dim edited = CType(TaskService.Mapper.Find(parent.TaskID), Task)
        ' The clone keeps the state before the edit, which ProcessEditTask compares against the
        ' edited task.
        Dim before = CType(edited.Clone(), Task)
        edited.Status = TaskStatus.DefaultStatuses.Complete
        TaskService.ProcessEditTask(Admin, before, edited, True)
        For Each row As DataRow In TaskService.Mapper.GetAllTasks().Select("ProjectID = " & prj.ProjectID)
            ' All three levels are Complete, including the grandchild.
            Assert.Equal(CInt(TaskStatus.DefaultStatuses.Complete), CInt(row("Status")))
        Next
    End Sub

    <Fact>
    Public Sub UserOptionsAreStoredAfterTheSectionIsReadAgain()
        ' Flips the stored value so the save is a real change that the read-back can see.
        Dim shown = Not Admin.UserOptions.ShowWflHistory
        ' As Mono does for a request to a path it has not served before.
        Dim doc As New Xml.XmlDocument()
        doc.Load(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        ' Rebuilds the configuration section from the file before saving.
        Call New ZalteRex.Common.EPConfigSectionHandler().Create(Nothing, Nothing, doc.SelectSingleNode("/configuration/ZalteRexConfig"))
        Dim uo = Admin.UserOptions
        Assert.True(UserOptionsService.Mapper.SaveUserOptions(uo.Tooltips, uo.ShowCompletedPjs, uo.ShowCompletedTasks, shown, Admin.UserID))
        ' Reads the stored procedure directly rather than through any cached options.
        Dim stored As DataSet = ZalteRex.DataFacade.StorageProxy.Storage.ExecuteCommand("sp_GetUserOptions", Admin.UserID)
        Assert.Equal(shown, CBool(stored.Tables(0).Rows(0)("ShowWflHistory")))
    End Sub

    <Fact>
    Public Sub RemovalIsRefusedWhileInUse()
        ' A new role copying role 2's permissions.
        Dim role = RoleService.AddRole(Unique("Role"), "r", CType(RoleService.Mapper.Find(2), Role).PermissionXML, 0)
        Assert.Equal(RoleService.RoleRemovalAbilityEnum.RemovalAllowed, RoleService.CheckRoleRemovalAbility(role.RoleID))
        Dim pm As New ProjectMember() With {.UserID = 1, .RoleID = role.RoleID, .PermissionXML = role.PermissionXML}
        Dim member = NewProject(members:=New ProjectMemberCollection() From {pm})
        ' Once a project member uses the role, removal is refused.
        Assert.Equal(RoleService.RoleRemovalAbilityEnum.RoleHasUsers, RoleService.CheckRoleRemovalAbility(role.RoleID))
        ProjectService.RemoveProject(member.ProjectID, Admin)
        ' The project is removed first, so the role no longer has users when it is removed.
        RoleService.RemoveRole(role.RoleID)
        ' Role 2 is built in and can never be removed.
        Assert.Equal(RoleService.RoleRemovalAbilityEnum.RoleIsBuiltin, RoleService.CheckRoleRemovalAbility(2))
        Dim prj = NewProject()
        Dim cat = CType(prj.Categories(0), Category)
        ' An empty category can be removed; a task in it blocks removal.
        Assert.True(CategoryService.CanRemove(cat.CategoryID))
        Dim t = NewTask(prj, "Busy")
        Assert.False(CategoryService.CanRemove(cat.CategoryID))
        TimeEntryService.AddTimeEntry(1, prj.ProjectID, t.TaskID, "x", Date.Today, 1D, 0)
        ' A time entry on the task blocks deleting the task.
        Assert.False(TaskService.CanDelete(t))
        ' User 1 cannot be removed.
        Assert.False(UserService.CanRemove(1))
        ' The task the user made in the first project doesn't keep the user in another one.
        Assert.False(UserService.CannotRemoveProjectMember(New ProjectMember() With {.UserID = 1, .ProjectID = NewProject().ProjectID}))
    End Sub
#End Region
End Class
