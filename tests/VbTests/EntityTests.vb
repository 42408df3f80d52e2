Imports System.Linq
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.DataFacade
Imports ZalteRex.DataFacade.Operations

''' <summary>Entities through the mappers, the data facade's commands and the notification templates.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class EntityTests
    Public Sub New()
        DataFixture.Ensure()
    End Sub

    ''' <summary>
    ''' The mapper is picked by the static type T, not by the runtime type. The same object is
    ''' returned, so callers can chain With initializers.
    ''' </summary>
    Friend Shared Function Save(Of T As IDomainObject)(obj As T) As T
        Dim o As IDomainObject = obj
        Assert.True(MapperRegistry.GetMapper(GetType(T)).Insert(o))
        Return obj
    End Function

    Friend Shared Function NewProject() As Project
        Return Save(New Project With {.Name = "P" & Guid.NewGuid().ToString("N")})
    End Function

    Private Shared Function NewTask(p As Project, title As String) As Task
        ' Each call makes its own category in the project. The task isn't saved, so callers can
        ' add assignees first.
        Dim cat = Save(New Category("C", "Cat", 1D) With {.ProjectID = p.ProjectID})
        Return New Task With {.ProjectID = p.ProjectID, .CategoryID = cat.CategoryID, .Title = title, .TaskType = Task.TaskTypeEnum.Task}
    End Function

    <Fact>
    Public Sub MapperInsertsReadsUpdatesAndDeletesAnEntity()
        Dim m = MapperRegistry.GetMapper(GetType(Project))
        Dim p As IDomainObject = New Project With {.Name = "Crud", .Amount = 12.5D, .IncludeTax = True}
        Assert.True(m.Insert(p))
        Dim id = CInt(p.ID)
        Assert.True(id > 0)
        CType(p, Project).Name = "Crud " & id
        Assert.True(m.Update(p))
        ' Flushing drops the cached Project, so Find builds a new object from the store, as
        ' NotSame checks.
        MapperRegistry.FlushObjects(GetType(Project))
        Dim read = CType(m.Find(id), Project)
        Assert.NotSame(p, read)
        Assert.Equal("Crud " & id, read.Name)
        Assert.Equal(12.5D, read.Amount)
        Assert.True(read.IncludeTax)
        Assert.True(m.Delete(p))
        ' After Delete, Find throws instead of returning Nothing.
        Assert.Throws(Of Solvetix.Core.ObjectNotFoundException)(Function() m.Find(id))
    End Sub

    <Fact>
    Public Sub TaskGridCommandReturnsTasksAndTheirAssigneesAsTwoResultSets()
        Dim p = NewProject()
        Dim t = NewTask(p, "Grid task")
        t.Assignees.Add(MapperRegistry.GetMapper(GetType(User)).Find(1))
        Save(t)
        ' The stored procedure's arguments are passed positionally, in its parameter order.
        Dim ds As DataSet = StorageProxy.Storage.ExecuteCommand("sp_TGGetTasks", New Integer() {p.ProjectID}, True, True, Date.MaxValue, Date.MaxValue,
            p.ProjectID, "T"c, "", "", 0, True, 0, False, New Integer() {t.TaskID}, 0)
        Assert.Equal(2, ds.Tables.Count)
        ' Tasks come back with negated ids, e.g. task 40 as -40.
        Assert.Equal(-t.TaskID, CInt(ds.Tables(0).Rows(0)("ID")))
        Assert.Equal("Grid task", ds.Tables(0).Rows(0)("Title"))
        ' The second result set holds the assignees, one row per task and user; user 1 shows as
        ' Administrator.
        Assert.Equal("Administrator", ds.Tables(1).Select("TaskID = " & t.TaskID)(0)("AssignedToName"))
    End Sub

    <Fact>
    Public Sub ProjectListsItsCategoriesAndTakesThemWhenDeleted()
        Dim p = NewProject()
        Dim c1 = Save(New Category("DEV", "Development", 3D) With {.ProjectID = p.ProjectID})
        Save(New Category("QA", "Testing", 1.5D) With {.ProjectID = p.ProjectID})
        ' Compared after sorting by name, so the order the project returns doesn't matter.
        Assert.Equal({"Development", "Testing"}, p.Categories.Cast(Of Category)().Select(Function(c) c.Name).OrderBy(Function(n) n))
        Assert.Equal(c1.CategoryID, CType(MapperRegistry.GetMapper(GetType(Category)), DACCategories).GetCategoryID(p.ProjectID, "Development"))
        Dim o As IDomainObject = p
        MapperRegistry.GetMapper(GetType(Project)).Delete(o)
        ' Flushed so the count is read from the store after the project delete.
        MapperRegistry.FlushObjects(GetType(Category))
        Assert.Equal(0, CType(MapperRegistry.GetMapper(GetType(Category)), DACCategories).GetCategories(p.ProjectID).Count)
    End Sub

    <Fact>
    Public Sub TaskKeepsItsAssigneesInStepAndGetsAWorkflowEntry()
        Dim users = MapperRegistry.GetMapper(GetType(User))
        Dim other = Save(New User With {.UserName = "u" & Guid.NewGuid().ToString("N"), .DisplayName = "Other", .RoleID = 3, .Enabled = True})
        Dim t = NewTask(NewProject(), "Assigned task")
        t.Assignees.Add(users.Find(1))
        t.Assignees.Add(other)
        Save(t)
        Dim wf = Save(New WorkflowEntry With {.ObjectID = t.TaskID, .ObjectType = WorkflowEntry.ObjectTypeEnum.Task,
            .Action = WorkflowEntry.ActionEnum.Add, .UserID = 1, .OwnerID = 1, .EntryDate = Now, .Description = "created"})
        ' Flushed so Find loads a new Task with its assignees from the store.
        MapperRegistry.FlushObjects(GetType(Task))
        Dim m = CType(MapperRegistry.GetMapper(GetType(Task)), DACTasks)
        Dim read = CType(m.Find(t.TaskID), Task)
        Assert.Equal(2, read.Assignees.Count)
        ' User 1 is dropped and Update must write the change, leaving only the other user in
        ' sp_GetTaskAssignees.
        read.Assignees.Remove(read.Assignees.Cast(Of User)().First(Function(u) u.UserID = 1))
        Dim o As IDomainObject = read
        Assert.True(m.Update(o))
        Dim ds As DataSet = StorageProxy.Storage.ExecuteCommand("sp_GetTaskAssignees", t.TaskID)
        Assert.Equal({other.UserID}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("UserID"))))
        Dim wfl = CType(MapperRegistry.GetMapper(GetType(WorkflowEntry)), DACWorkflow)
        Dim history = wfl.GetWorkflowCollection(t.TaskID, WorkflowEntry.ObjectTypeEnum.Task)
        Assert.Equal(wf.WorkflowID, CType(history(0), WorkflowEntry).WorkflowID)
        ' The owner comes from the saved entry's OwnerID.
        Assert.Equal(1, wfl.GetOwnerID(t.TaskID, WorkflowEntry.ObjectTypeEnum.Task))
    End Sub

    <Fact>
    Public Sub CustomFieldColumnIsAddedAndSeenOnTheTask()
        ' The custom-field setup runs before MDService.AddNew.
        ZalteRex.Common.Tools._hack_InitCustomFields()
        Dim fd = Solvetix.Core.Metadata.MDService.AddNew(2, "Customer ref", Solvetix.Core.Metadata.DataTypeEnum.Text)
        Try
            Dim t = NewTask(NewProject(), "Custom field task")
            t.CustomFieldByName(fd.FieldName) = "REF-7"
            Save(t)
            MapperRegistry.FlushObjects(GetType(Task))
            Dim read = CType(MapperRegistry.GetMapper(GetType(Task)).Find(t.TaskID), Task)
            Assert.Equal("REF-7", read.CustomFieldByName(fd.FieldName))
        Finally
            ' The field is removed even on failure, so later tests don't see the extra column.
            Solvetix.Core.Metadata.MDService.Delete(fd.FieldID)
        End Try
    End Sub

    <Fact>
    Public Sub TextCommandRunsTheGivenSql()
        Dim actions = New DACActions().GetAllActions()
        ' 28 actions from the database script's default data, only one of them completing a bug.
        Assert.Equal(28, actions.Rows.Count)
        Assert.Single(actions.Select("Target = 'Bug' AND Operation = 'Complete'"))
    End Sub

    <Fact>
    Public Sub StoredProcedureCommandAnswersWithItsResult()
        Dim roles = CType(MapperRegistry.GetMapper(GetType(Role)), DACRoles)
        ' Eight roles, the same count DataTests reads from the default data.
        Assert.Equal(8, roles.GetRoles().Count)
        Assert.True(DACRoles.GetUserCountByRole(1) >= 1)
    End Sub

    <Fact>
    Public Sub XmlSourceCommandRunsTheQueryFileOfTheCommandFolder()
        Dim list = CType(MapperRegistry.GetMapper(GetType(User)), DACUsers).GetUserList()
        Assert.Equal("Administrator", list.Select("UserID = 1")(0)("DisplayName"))
    End Sub

    <Fact>
    Public Sub NotificationIsRenderedThroughTheTemplateOfItsAction()
        ' XslTransform reads its configuration section, which System.Web (once started) reads for the application.
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".appPath", WebRootFileHelper.Root)
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/", ""), New System.Web.HttpResponse(New IO.StringWriter()))
        Try
            Dim admin = MapperRegistry.GetMapper(GetType(User)).Find(1)
            Dim t = New Task With {.Title = "Mail task"}
            ' The Task/Add template is expected to render the user, the task title and the
            ' request's base URL.
            Dim html = New ZalteRex.Templates.XSLTransformation().MessageGenerate(Nothing, t, admin, New Action("Task", Operation.Add), New Hashtable)
            Assert.Contains("Administrator", html)
            Assert.Contains("Mail task", html)
            Assert.Contains("http://localhost/", html)
            Dim ex = Assert.Throws(Of ZalteRex.Templates.XSLTransformation.TemplateException)(
                Function() New ZalteRex.Templates.XSLTransformation().MessageGenerate(Nothing, t, admin, New Action("Project", Operation.Add), New Hashtable))
            ' The Project/Add template has no file, so the failure surfaces as a TemplateException
            ' wrapping FileNotFoundException.
            Assert.IsType(Of IO.FileNotFoundException)(ex.InnerException)
        Finally
            System.Web.HttpContext.Current = Nothing
        End Try
    End Sub
End Class
