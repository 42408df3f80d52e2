Imports System.Xml
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports RG = ReportGenerator

''' <summary>Imports (CSV, project XML), custom fields and custom reports through the running data path.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class BusinessServicesTests
    ''' <summary>
    ''' Shared, so the custom-field setup runs once per test process even though each test gets a
    ''' new instance.
    ''' </summary>
    Private Shared _customFieldsReady As Boolean

    Public Sub New()
        ' Runs before the custom-field setup, which needs the configuration and database that
        ' Ensure prepares.
        DataFixture.Ensure()
        If Not _customFieldsReady Then ZalteRex.Common.Tools._hack_InitCustomFields()
        _customFieldsReady = True
    End Sub

    ''' <summary>
    ''' Values bind in order to the ? placeholders. The result is the scalar of the first row and
    ''' column.
    ''' </summary>
    Private Shared Function Sql(text As String, ParamArray values() As Object) As Object
        Dim p As Solvetix.Core.Data.IDataProvider = Solvetix.Core.Configuration.Provider
        Return p.ExecuteScalar(p.GetGenericCommand(text, values))
    End Function

    ''' <summary>
    ''' Returns obj.ID as read after the save, so a key the save assigns is what the caller gets.
    ''' </summary>
    Private Shared Function Save(obj As Solvetix.Core.Interfaces.IDomainObject, mapper As Solvetix.Core.Mapping.MapperBase) As Integer
        mapper.Save(obj)
        Return CInt(obj.ID)
    End Function

    <Fact>
    Public Sub CsvImportNestsTasksByParentId()
        Dim lines As New ArrayList From {"1;Design;""Plan; then draw"";;8", "", "2;Build;;1;16", "3;Ship;;;2"}
        ' Maps field names to column indexes as strings. "Start on" gets -1, an index no line has.
        Dim columns As New Hashtable From {{"Id", "0"}, {"Name", "1"}, {"Description", "2"}, {"ParentId", "3"}, {"Duration", "4"}, {"Start on", "-1"}}
        Dim prj As ImportProject = New CsvParser().ParseFile(lines, columns)
        ' Two top-level tasks: Design and Ship. Build is counted only under Design.
        Assert.Equal(2, prj.Tasks.Count)
        For Each t As ImportTask In prj.Tasks.Values
            If t.Name = "Design" Then
                Assert.Equal("Plan; then draw", t.Description)
                Dim subs As New ArrayList(t.Tasks.Values)
                Assert.Equal("Build", CType(subs(0), ImportTask).Name)
                Assert.Equal(16, CType(subs(0), ImportTask).Duration)
            Else
                Assert.Equal(0, t.Tasks.Count)
            End If
        Next
    End Sub

    <Fact>
    Public Sub XmlProjectImportCreatesProjectMembersAndSubtasks()
        Dim doc As New XmlDocument()
        ' By outline, the level-0 row heads the file, Phase (1) is at level 1 and Step (1.1) at
        ' level 2 under it. Phase's duration of 24 hours comes back as 24 at the EstDuration
        ' check. The one assignment puts resource 7 on Step.
        doc.LoadXml("<Project xmlns='http://schemas.microsoft.com/project'><Title>Plan</Title><Subject>From file</Subject><Tasks>" &
            "<Task><UID>0</UID><Name>Plan</Name><OutlineNumber>0</OutlineNumber><OutlineLevel>0</OutlineLevel></Task>" &
            "<Task><UID>1</UID><Name>Phase</Name><OutlineNumber>1</OutlineNumber><OutlineLevel>1</OutlineLevel><Duration>PT24H0M0S</Duration></Task>" &
            "<Task><UID>2</UID><Name>Step</Name><OutlineNumber>1.1</OutlineNumber><OutlineLevel>2</OutlineLevel></Task></Tasks>" &
            "<Resources><Resource><UID>7</UID><Name>Bob</Name></Resource></Resources>" &
            "<Assignments><Assignment><TaskUID>2</TaskUID><ResourceUID>7</ResourceUID></Assignment></Assignments></Project>")
        Dim parsed As ImportProject = CType(New ImportXMLParser().Parse(doc)(0), ImportProject)
        ' Only Phase is top-level, since Step is nested under it and the level-0 row isn't a task.
        Assert.Equal(1, parsed.Tasks.Count)
        Assert.Equal(1, parsed.Users.Count)

        ' Project saves clear the web cache of the running request.
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/", ""), New System.Web.HttpResponse(New IO.StringWriter()))
        Dim import As New MSProjectImport()
        ' Keyed by resource UID 7: its assignments go to local user 1 with role 2.
        Dim mapping As New Hashtable From {{7, New Hashtable From {{"epUserID", 1}, {"epRoleID", 2}, {"msprjID", 7}}}}
        ' The import pulls the mapping and the parsed project through these delegates when it
        ' runs.
        import.AttachMethods(Function() mapping, Function() parsed)
        ' A random suffix keeps the name distinct from projects other tests create in the same
        ' database.
        import.ProjectName = "Imported " & Guid.NewGuid().ToString("N").Substring(0, 6)
        import.ProjectDescription = "From file"
        Try
            Assert.True(import.Import(CType(UserService.Mapper.Find(1), User)))
        Finally
            ' Reset in Finally, so later tests start without a current context even when the
            ' import fails.
            System.Web.HttpContext.Current = Nothing
        End Try
        ' Import returning True isn't enough; the recorded exception must be empty too.
        Assert.Null(import.LastException)

        Dim prj As Project = CType(ProjectService.Mapper.Find(import.ProjectID), Project)
        Assert.Equal(import.ProjectName, prj.Name)
        Dim tasks As New Hashtable
        For Each t As Task In TaskService.Mapper.GetList()
            ' Tasks of this project keyed by title, so Phase and Step can be picked out below.
            If t.ProjectID = prj.ProjectID Then tasks(t.Title) = t
        Next
        Dim phase As Task = CType(tasks("Phase"), Task), stp As Task = CType(tasks("Step"), Task)
        Assert.Equal(24D, phase.EstDuration)
        ' Step (1.1) must hang under Phase (1).
        Assert.Equal(phase.TaskID, stp.ParentID)
        ' The resource-7 assignment is resolved through the mapping to one local user.
        Assert.Equal(1, stp.Assignees.Count)
        ' A category that tasks use can't be removed; an unused one can.
        Assert.False(CategoryService.CanRemove(phase.CategoryID))
        ' The project's other categories are unused, so each of them can be removed.
        For Each c As Category In prj.Categories
            If c.CategoryID <> phase.CategoryID Then Assert.True(CategoryService.CanRemove(c.CategoryID))
        Next
    End Sub

    <Fact>
    Public Sub CustomFieldIsAddedRenamedAndDroppedInTheReportFields()
        ' A Number custom field on projects is expected to appear in the "projects" report
        ' datasource as a Decimal field with the same FieldName.
        Dim fd As Solvetix.Core.Metadata.FieldDesc = CustomFieldsService.AddNew(Entity.EntityEnum.Project, "Budget", Solvetix.Core.Metadata.DataTypeEnum.Number)
        Dim ds As RG.Entities.Datasource = Nothing
        For Each d As RG.Entities.Datasource In RG.Operations.DatasourceService.Mapper.GetList()
            ' The last match wins. With no match, ds stays Nothing and the loop below throws.
            If d.InternalID = "projects" Then ds = d
        Next
        Dim found As RG.Entities.DatasourceField = Nothing
        For Each f As RG.Entities.DatasourceField In ds.Fields
            If f.FieldName = fd.FieldName Then found = f
        Next
        Assert.Equal(RG.Entities.DataTypeEnum.Decimal, found.Datatype)

        CustomFieldsService.Update(CInt(fd.ID), "Budget EUR")
        ' found was read before the rename, so the test expects the datasource's field object
        ' itself to carry the new display name.
        Assert.Equal("Budget EUR", found.DisplayName)
        CustomFieldsService.Delete(CInt(fd.ID))
        For Each f As RG.Entities.DatasourceField In ds.Fields
            ' After the delete, no field of the datasource keeps that name.
            Assert.NotEqual(fd.FieldName, f.FieldName)
        Next
    End Sub

    <Fact>
    Public Sub CustomReportDataKeepsTheTemplateFieldsSortAndFilter()
        Dim ids As New ArrayList
        ' Two projects with durations 8 and 20, the values the Between filter tests below.
        For Each row As Object() In {New Object() {"RG Alpha", 8D}, New Object() {"RG Beta", 20D}}
            Sql("INSERT INTO TT_Projects (Name, Description, EstDuration, Status) VALUES (?, 'report test', ?, 1)", row(0), row(1))
            ids.Add(CInt(Sql("SELECT ProjectID FROM TT_Projects WHERE Name = ?", row(0))))
        Next
        Dim ds As RG.Entities.Datasource = Nothing
        For Each d As RG.Entities.Datasource In RG.Operations.DatasourceService.Mapper.GetList()
            If d.InternalID = "projects" Then ds = d
        Next
        Dim templ As RG.Entities.Template = CType(RG.Operations.TemplateService.Mapper.CreateObject(), RG.Entities.Template)
        templ.Name = "Projects by name"
        templ.DatasourceID = ds.DatasourceID
        ' Saved before its fields, so TemplateID holds the key the fields point to.
        Save(templ, RG.Operations.TemplateService.Mapper)
        Dim order() As String = {"Name", "EstDuration", "EstCompletionDate"}
        For Each f As RG.Entities.DatasourceField In ds.Fields
            If Array.IndexOf(order, f.FieldName) >= 0 Then
                ' SortOrder is the position in order plus one: Name 1, EstDuration 2,
                ' EstCompletionDate 3.
                Dim tf As New RG.Entities.TemplateField(f) With {.TemplateID = templ.TemplateID, .SortOrder = Array.IndexOf(order, f.FieldName) + 1}
                ' Name descending, so "RG Beta" sorts before "RG Alpha".
                If f.FieldName = "Name" Then tf.SortDirection = RG.Entities.SortDirectionEnum.Desc
                Save(tf, RG.Operations.TemplateService.FieldsMapper)
            End If
        Next
        Assert.Equal(3, templ.Fields.Count)
        ' Limits the report to the two projects inserted above.
        ds.Params.FindParam("ProjectIDs").Value = ids.ToArray(GetType(Integer))

        Dim data As DataView = RG.Operations.TemplateService.GetReportData(templ)
        Assert.Equal(3, data.Table.Columns.Count)
        ' Columns follow SortOrder, so EstDuration is at index 1.
        Assert.Equal("EstDuration", data.Table.Columns(1).ColumnName)
        Assert.Equal("RG Beta", data(0)("Name"))
        Dim xml As XmlDocument = RG.Operations.TemplateService.GetXMLReport(templ, data)
        Assert.Equal("Estimated Hours", xml.SelectSingleNode("/report/columns/column[2]/@title").Value)
        ' Row 2 is Alpha because of the descending Name sort.
        Assert.Equal("RG Alpha", xml.SelectSingleNode("/report/rows/row[2]/cell[1]").InnerText)

        templ.Filter = New RG.Entities.SimpleFilter(RG.Entities.FilterDestinationEnum.DataFilter)
        ' Between 5 and 10 keeps Alpha (8) and drops Beta (20).
        Dim range As New RG.Entities.FieldFilterCondition(templ.Fields.FindField("EstDuration")) With {.ConditionType = RG.Entities.FilterConditionTypeEnum.Between, .Value = New Decimal() {5D, 10D}}
        templ.Filter.Conditions.Add(range)
        Assert.Equal("RG Alpha", RG.Operations.TemplateService.GetReportData(templ)(0)("Name"))
        range.Value = Nothing
        ' With the range value cleared, only the name list filters: Beta matches and no Gamma row
        ' exists, so one row remains.
        templ.Filter.Conditions.Add(New RG.Entities.FieldFilterCondition(templ.Fields.FindField("Name")) With {.Value = New Object() {"RG Beta", "RG Gamma"}})
        Assert.Equal(1, RG.Operations.TemplateService.GetReportData(templ).Count)
        ' Range is offered as a default filter for the numeric EstDuration field but not for the
        ' text Name field.
        Assert.DoesNotContain(RG.Entities.DefaultFilterTypeEnum.Range, RG.Operations.TemplateService.GetAllowedDefFilterTypes(templ.Fields.FindField("Name")))
        Assert.Contains(RG.Entities.DefaultFilterTypeEnum.Range, RG.Operations.TemplateService.GetAllowedDefFilterTypes(templ.Fields.FindField("EstDuration")))
    End Sub

End Class
