Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.Web.Security

Namespace Global.ASP
    ''' <summary>
    ''' Gives the tests a page type in the ASP namespace, named like the page that the storage keys
    ''' and the SaveSpecial name below refer to.
    ''' </summary>
    Public Class tasknav2_aspx
        Inherits System.Web.UI.Page
    End Class
End Namespace

''' <summary>
''' xUnit makes a new instance for each test and disposes it afterwards, so clearing
''' HttpContext.Current in both places keeps one test's request and user from reaching the next.
''' </summary>
Public Class WebCommonTests
    Implements IDisposable

    Public Sub New()
        ' Mono's Page constructor reads web configuration only outside a request.
        HttpContext.Current = Nothing
    End Sub

    ''' <summary>
    ''' Installs a request for TaskNav2.aspx whose response writes to memory, then a principal with
    ''' user ID 7 and role "1", which the security and storage tests read back.
    ''' </summary>
    Private Shared Sub BeginRequest()
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/TaskNav2.aspx", ""), New HttpResponse(New StringWriter()))
        HttpContext.Current.User = New CustomPrincipal(New System.Security.Principal.GenericIdentity("admin"), 7, "1", "Admin")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        HttpContext.Current = Nothing
    End Sub

    <Fact>
    Public Sub Encrypt_GivesTheStoredPasswordForm()
        ' Compares against a fixed stored form, so any change to how Encrypt hashes or formats its
        ' output would break matching of stored passwords.
        Assert.Equal("D033E22AE348AEB5660FC2140AEC35850C4DA997", TTSecurity.Encrypt("admin"))
    End Sub

    <Fact>
    Public Sub CleanStringRegex_StripsMarkupAndKeepsDatesAndAmounts()
        ' Tags are dropped but their inner text is kept, while slashes, colons and digits survive
        ' and quotes and a stray < are removed.
        Assert.Equal("Name alert(1)", TTSecurity.CleanStringRegex("Name <script>alert(1)</script>"))
        Assert.Equal("12/15/2026 10:30", TTSecurity.CleanStringRegex("12/15/2026 10:30"))
        Assert.Equal("ab", TTSecurity.CleanStringRegex("a""b<"))
    End Sub

    <Fact>
    Public Sub Security_ReadsTheRequestPrincipal()
        BeginRequest()
        ' Both answers come from the principal set by BeginRequest: ID 7 and role "1", so role "2"
        ' must be refused.
        Assert.Equal(7, TTSecurity.GetUserID())
        Assert.True(TTSecurity.IsInRole("1"))
        Assert.False(TTSecurity.IsInRole("2"))
    End Sub

    ''' <summary>
    ''' The list joins the page before it is filled, which lets its Page property lead
    ''' PersistentStorage back to the page, and its ID is the middle part of the saved key.
    ''' </summary>
    Private Shared Function NewList(ByVal page As System.Web.UI.Page, ParamArray values() As String) As DropDownList
        Dim ddl As New DropDownList
        ddl.ID = "ddlProjects"
        page.Controls.Add(ddl)
        For Each v As String In values
            ddl.Items.Add(v)
        Next
        Return ddl
    End Function

    <Fact>
    Public Sub SaveSpecial_PresetsAnotherPagesChoiceForThisUser()
        ' ProjectList presets TaskNav2's project filter, as its "taskList" command does.
        Dim si As New StorageItem
        si.Value = "5"
        ' The key is control type, control ID and page type joined by "~", naming TaskNav2 rather
        ' than the page doing the saving.
        si.Name = GetType(DropDownList).ToString & "~ddlProjects~ASP.TaskNav2_aspx"
        ' The pages are built before BeginRequest, while there is still no current context.
        Dim page As New ASP.tasknav2_aspx, other As New PersistentStorage(New System.Web.UI.Page)
        Dim ddl2Page As New ASP.tasknav2_aspx
        BeginRequest()
        other.AddItem(si)
        ' The saved name ends in user ID 7, so only that user's Load on TaskNav2 finds the value.
        other.SaveSpecial("TaskNav2_aspx7")

        Dim ddl As DropDownList = NewList(page, "0", "3", "5")
        Dim storage As New PersistentStorage(page)
        storage.Load()
        ' Given the list, PopulateControls selects the saved 5 among 0, 3 and 5.
        storage.PopulateControls(ddl)
        Assert.Equal("5", ddl.SelectedValue)

        ' Another user sees nothing saved.
        HttpContext.Current.User = New CustomPrincipal(New System.Security.Principal.GenericIdentity("u"), 8, "2", "U")
        ' User 8 has nothing saved, so the list keeps its first item, 0.
        Dim ddl2 As DropDownList = NewList(ddl2Page, "0", "5")
        Dim storage2 As New PersistentStorage(ddl2.Page)
        storage2.Load()
        ' With no argument, PopulateControls has to reach ddl2 through the page that was loaded.
        storage2.PopulateControls()
        Assert.Equal("0", ddl2.SelectedValue)
    End Sub

    <Fact>
    Public Sub Save_KeepsControlValuesBetweenVisits_AndSkipsValuesNoLongerListed()
        Dim page As New ASP.tasknav2_aspx, page2 As New ASP.tasknav2_aspx
        BeginRequest()
        Dim ddl As DropDownList = NewList(page, "0", "9")
        ddl.SelectedValue = "9"
        Dim chk As New CheckBox
        chk.ID = "chbAssigned" : chk.Checked = True
        page.Controls.Add(chk)
        Dim st As New PersistentStorage(page)
        st.AddItem(StorageItem.FromControl(ddl))
        st.AddItem(StorageItem.FromControl(chk))
        ' Stores 9 and the ticked box for user 7, each taken from its control by FromControl.
        st.Save()

        Dim chk2 As New CheckBox
        chk2.ID = "chbAssigned"
        page2.Controls.Add(chk2)
        ' The next visit lists only 0 and 4, so the stored 9 cannot be selected and the list stays
        ' on 0, while the checkbox is still restored.
        Dim ddl2 As DropDownList = NewList(page2, "0", "4")
        Dim st2 As New PersistentStorage(page2)
        st2.Load()
        st2.PopulateControls()
        Assert.True(chk2.Checked)
        Assert.Equal("0", ddl2.SelectedValue)
    End Sub

    <Fact>
    Public Sub TaskSchema_MergesObjectCardListsByKey()
        Dim card As New DataSet
        Dim pj As DataTable = card.Tables.Add("TT_Projects")
        pj.Columns.Add("ProjectID", GetType(Integer)) : pj.Columns.Add("Name", GetType(String))
        pj.Columns.Add("Status", GetType(Integer))
        pj.Rows.Add(1, "Alpha", 2) : pj.Rows.Add(2, "Beta", 2)
        Dim ts As New TaskSchema
        ts.Merge(card)
        ' A second merge of the same card must leave two rows, not four, since rows with an equal
        ' ProjectID are merged.
        ts.Merge(card)
        Dim names As String = ""
        For Each row As TaskSchema.TT_ProjectsRow In ts.TT_Projects
            names &= row.ProjectID & row.Name & ";"
        Next
        Assert.Equal("1Alpha;2Beta;", names)
    End Sub

    <Fact>
    Public Sub TimeEntrySchema_AddsTheEntrysTaskUnderItsProject()
        Dim card As New DataSet
        Dim pj As DataTable = card.Tables.Add("TT_Projects")
        pj.Columns.Add("ProjectID", GetType(Integer)) : pj.Columns.Add("Name", GetType(String))
        pj.Rows.Add(4, "Alpha")
        Dim tk As DataTable = card.Tables.Add("TT_Tasks")
        tk.Columns.Add("ProjectID", GetType(Integer)) : tk.Columns.Add("TaskID", GetType(Integer)) : tk.Columns.Add("Title", GetType(String))
        tk.Rows.Add(4, 10, "Build")
        Dim te As New TimeEntrySchema
        te.Merge(card)
        ' Task 11 is absent until it is added below.
        Assert.Null(te.TT_Tasks.FindByTaskID(11))
        ' Passing the project row found by key 4 ties the new task to that project, so its
        ' ProjectID reads back as 4 once TaskID is set to 11.
        Dim row As TimeEntrySchema.TT_TasksRow = te.TT_Tasks.AddTT_TasksRow(te.TT_Projects.FindByProjectID(4), "Closed task")
        row.TaskID = 11
        Assert.Equal(4, te.TT_Tasks.FindByTaskID(11)("ProjectID"))
        ' The merged task 10 stays findable by its key beside the added one.
        Assert.Equal("Build", te.TT_Tasks.FindByTaskID(10)("Title"))
    End Sub
End Class
