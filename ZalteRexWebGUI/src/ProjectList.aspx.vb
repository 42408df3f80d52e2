Imports System.Web.UI.WebControls

Imports ZalteRex
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.PermissionSystem

Imports Solvetix.Core
Imports Solvetix.Business

''' <summary>
''' Lists projects in a paged, filterable DataGrid on top of the DataListPage base class, and lets
''' users duplicate a project or jump to its task, bug or request list. Page_Load registers the
''' grid, data source, permission check and customer filter, handles a pending duplicate request
''' posted through hidden fields, and reapplies filters on postback. Page_DataGot caches per-project
''' count and permission tables, Page_PreRender binds the grid, and ProjectsGrid_ItemCreated uses
''' those cached tables to blank out row buttons. The canAddProjects field is shared across these
''' steps and decides whether creation and duplication controls are shown.
''' </summary>
Public Class ProjectList
    Inherits DataListPage

    Protected WithEvents Image3 As System.Web.UI.WebControls.Image
    Protected WithEvents Label7 As System.Web.UI.WebControls.Label
    Protected WithEvents projName As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hProjID As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Image4 As System.Web.UI.WebControls.Image
    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents NewProjectButton As SharedControls.MyImageButton
    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ImportProjectButton As SharedControls.MyImageButton
    Protected WithEvents ProjectsGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents doDuplicate As System.Web.UI.HtmlControls.HtmlInputHidden

    Private prevProjID As Integer = 0
    Protected WithEvents ddlCustomer As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnRefresh As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Set in both Page_Load and Page_DataGot, then read in PreRender and ItemCreated to enable the
    ''' new and import buttons, the duplicate buttons and the grid's last column.
    ''' </summary>
    Private canAddProjects As Boolean

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents tblFilter As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents RichGridPagersProjects As RichGridPagers

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' The no-data table's state is not kept in view state, so its visibility is worked out
        ' again on every request rather than restored from the last one.
        nodataTable.EnableViewState = False
    End Sub

#End Region

    ''' <summary>
    ''' Handed to AttachObjects as the access check, so the list is governed by the user's right to
    ''' list projects.
    ''' </summary>
    Private Function checkMyPermissions(ByVal queryUser As User) As Boolean
        Return PermissionService.CanList(queryUser, ObjectTypeEnum.Project)
    End Function

    ''' <summary>
    ''' Returns a new ProjectFilter with nothing set; the customer dropdown is added separately in
    ''' bindFilters.
    ''' </summary>
    Private Function acquireProjectFilter() As ZalteRex.Common.Filter
        Dim pFilter As ZalteRex.Common.ProjectFilter = New ZalteRex.Common.ProjectFilter()

        Return pFilter
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        canAddProjects = PermissionService.CanCreateRight(Me.CurrentUser, ObjectTypeEnum.Project)

        ' Wires the grid, its empty-data table, the project mapper and RequestList data source,
        ' and the permission and filter callbacks into the base class; this has to happen on every
        ' request before binding.
        AttachObjects(ProjectsGrid, _
                    nodataTable, _
                    New Integer() {}, _
                    ProjectService.Mapper, _
                    New RequestListDelegate(AddressOf ProjectService.RequestList), _
                    New DataListPageAccessDelegate(AddressOf checkMyPermissions), _
                    New AcquireFilterDelegate(AddressOf acquireProjectFilter))

        ' Filters are registered on every request so that the postback handling below can read the
        ' dropdown's value.
        bindFilters()

        If Not IsPostBack Then
            ' Name becomes the default sort only on the first request, so a sort the user chose
            ' later survives postbacks.
            SortField = "Name"
        End If

        ' A duplicate request arrives from the client as doDuplicate "true" plus a non-empty name
        ' that is not the literal "null"; the flag is cleared first so a later postback does not
        ' run the copy again.
        If doDuplicate.Value = "true" And projName.Value <> "" And projName.Value <> "null" Then
            doDuplicate.Value = ""
            Dim name As String
            ' Names are trimmed and cut to 49 characters, so a 60-character entry keeps only its
            ' first 49.
            If projName.Value.Trim().Length > 49 Then
                name = projName.Value.Trim().Substring(0, 49)

            Else
                name = projName.Value.Trim()

            End If
            ' If the name is already taken, the err19 message is shown and the name is cleared,
            ' and no copy is made.
            If Not ProjectService.IsProjNameNotExist(name, -1) Then
                lblErr.Text = Me.RM.GetResourceString("err19")
                projName.Value = ""
            Else
                Dim pname As String = name
                If pname.Length > 49 Then
                    pname = pname.Substring(0, 49)

                End If
                ' hProjID must hold an integer project ID here, because CInt fails on any other
                ' text.
                ProjectService.DuplicateProject(Me.CurrentUser, CInt(hProjID.Value), pname)
                projName.Value = ""
                lblErr.Text = ""
            End If
        End If

        If Me.IsPostBack Then
            ' On postback the filter values are pushed to the grid again, so a changed customer
            ' selection takes effect before PreRender binds it.
            OnFilterValueChanged(ProjectsGrid)
        End If

        ' The pager is pointed at the grid on every request; it is bound later, in
        ' bindProjectList.
        RichGridPagersProjects.GridSource = Me.ProjectsGrid

    End Sub

    Private Sub bindFilters()
        With Me.FilterList
            ' Registers the customer dropdown under key 1, with getCustomerListForFilter supplying
            ' its entries.
            .AddFilter(Me.ddlCustomer, 1, _
              New ZalteRex.Common.FilterList.GetFilterValuesDelegate(AddressOf getCustomerListForFilter))

        End With
    End Sub

    ''' <summary>
    ''' Builds the customer filter entries keyed by ID, with 0 meaning all customers and
    ''' Integer.MaxValue meaning projects without a customer. Because SortedList orders by key,
    ''' "all" comes first, customers follow in ID order and "without" comes last. SortedList.Add
    ''' throws on a duplicate key, so a customer whose ID is 0 or Integer.MaxValue would clash with
    ''' the fixed entries.
    ''' </summary>
    Private Function getCustomerListForFilter() As SortedList
        Dim sl As New SortedList
        sl.Add(0, Me.RM.GetResourceString("all_items"))
        Dim dt As DataTable = CustomerService.RequestList(Me.CurrentUser)
        If Not dt Is Nothing Then
            Dim dr As DataRowView
            For Each dr In dt.DefaultView
                sl.Add(dr("CustomerID"), dr("CompanyName"))
            Next
        End If
        sl.Add(Integer.MaxValue, Me.RM.GetResourceString("without_customer"))

        Return sl
    End Function

    Private countTable, permTable As DataTable

    ''' <summary>
    ''' Runs once the base class has fetched the list data, and caches what ItemCreated needs for
    ''' each row.
    ''' </summary>
    Private Sub Page_DataGot(ByVal sender As Object, ByVal e As DataGotEventArgs) Handles MyBase.DataGot
        countTable = e.DataTable

        Dim pc(1) As DataColumn
        pc(0) = countTable.Columns("ProjectID")
        pc(1) = countTable.Columns("ManagerDisplayName")
        ' A composite key of ProjectID and ManagerDisplayName lets ItemCreated find a row's counts
        ' with Rows.Find using exactly those two values.
        countTable.PrimaryKey = pc

        ' Holds each allowed project's permission set as XML in its Security column, which
        ' ItemCreated looks up by ProjectID.
        permTable = PermissionService.GetAllowedProjectsWithPermissions(Me.CurrentUser).Tables(0)

        canAddProjects = PermissionService.CanCreateRight(Me.CurrentUser, ObjectTypeEnum.Project)
    End Sub

    Private Sub bindProjectList()
        ' SortSuffix is set to ProjectID on each bind, just before the base class binds the grid.
        SortSuffix = "ProjectID"
        Bind(ProjectsGrid)
        ' Only users who may create projects see the grid's last column.
        ProjectsGrid.Columns(ProjectsGrid.Columns.Count - 1).Visible = canAddProjects
        RichGridPagersProjects.Bind()

    End Sub

#Region " Click checks "

    ''' <summary>
    ''' Stores a dropdown value for another page under a name made of the DropDownList type name
    ''' plus magicId, and saves it per user. For example, user 42 with magicName "TaskNav2_aspx" is
    ''' saved as "TaskNav2_aspx42".
    ''' </summary>
    Private Sub createStorageItem(ByVal magicId As String, ByVal magicValue As String, ByVal magicName As String)
        Dim si As New StorageItem

        si.Value = magicValue
        si.Name = GetType(System.Web.UI.WebControls.DropDownList).ToString + magicId
        Storage.AddItem(si)
        Storage.SaveSpecial(magicName + CurrentUser.UserID.ToString)

    End Sub

    ''' <summary>
    ''' Only data rows are handled, and only while the grid has a data source, that is during a
    ''' fresh bind and not when rows are rebuilt from view state. Cells 6 and 7 must contain the
    ''' named controls, and countTable and permTable must already be filled by Page_DataGot.
    ''' </summary>
    Private Sub ProjectsGrid_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ProjectsGrid.ItemCreated
        With e.Item
            If .ItemType = ListItemType.AlternatingItem Or _
                .ItemType = ListItemType.Item Then
                If Not Me.ProjectsGrid.DataSource Is Nothing Then
                    Dim hlA As HyperLink = e.Item.Cells(6).FindControl("hlAttachments")
                    Dim hlP As HyperLink = e.Item.Cells(6).FindControl("hlMessages")
                    Dim bD As ImageButton = e.Item.Cells(7).FindControl("btnDuplicate")
                    Dim bT As SharedControls.MyImageButton = e.Item.Cells(6).FindControl("btnTaskList")
                    Dim bR As SharedControls.MyImageButton = e.Item.Cells(6).FindControl("btnReqList")
                    Dim bB As SharedControls.MyImageButton = e.Item.Cells(6).FindControl("btnBugList")

                    Dim dr As DataRow = CType(.DataItem, DataRowView).Row

                    ' If no count row matches, the task, bug, request and message controls are
                    ' left as they are; attachments are still checked below.
                    Dim cntr As DataRow = countTable.Rows.Find(New Object() {dr("ProjectID"), dr("ManagerDisplayName")})

                    Dim appropriate As Boolean

                    If Not cntr Is Nothing Then
                        appropriate = False
                        ' The task button is blanked when the project has no tasks, or when the
                        ' authorized task list for this user has exactly one entry; bugs and
                        ' requests below follow the same rule.
                        If cntr("TaskCount") = 0 Then
                            appropriate = True
                        Else
                            Dim list As Integer() = PermissionService.GetAuthorizedTaskList(Me.CurrentUser, CType(dr("ProjectID"), Integer))
                            If list.Length = 1 Then
                                appropriate = True
                            End If
                        End If

                        If appropriate Then
                            bT.ImageUrl = "images\empty.gif"
                            bT.Enabled = False
                            bT.ToolTip = ""
                        End If

                        appropriate = False
                        If cntr("BugCount") = 0 Then
                            appropriate = True
                        Else
                            Dim list As Integer() = PermissionService.GetAuthorizedBugList(Me.CurrentUser, CType(dr("ProjectID"), Integer))
                            If list.Length = 1 Then
                                appropriate = True
                            End If
                        End If

                        If appropriate Then
                            bB.ImageUrl = "images\empty.gif"
                            bB.Enabled = False
                            bB.ToolTip = ""
                        End If

                        appropriate = False
                        If cntr("RequestCount") = 0 Then
                            appropriate = True
                        Else
                            Dim list As Integer() = PermissionService.GetAuthorizedRequestList(Me.CurrentUser, CType(dr("ProjectID"), Integer))
                            If list.Length = 1 Then
                                appropriate = True
                            End If
                        End If

                        If appropriate Then
                            bR.ImageUrl = "images\empty.gif"
                            bR.Enabled = False
                            bR.ToolTip = ""
                        End If

                        appropriate = False
                        ' The messages link is disabled when the count is zero, or when none of
                        ' the project's messages can be seen by this user; otherwise it opens
                        ' OpenMessages with the project ID.
                        If cntr("MessageCount") = 0 Then
                            appropriate = True
                        Else
                            Dim msgProject As Project = ProjectService.Mapper.Find(dr("ProjectID"))
                            If MessageService.GetMessagesForProject(msgProject, CurrentUser).Count = 0 Then
                                appropriate = True
                            End If
                        End If

                        If appropriate Then
                            hlP.ImageUrl = "images\empty.gif"
                            hlP.CssClass = "special"
                            hlP.Enabled = False
                            hlP.ToolTip = ""
                        Else
                            hlP.NavigateUrl = String.Format("javascript: OpenMessages({0});", dr("ProjectID"))
                        End If
                    End If

                    appropriate = False
                    ' The attachment count comes from the grid row itself rather than countTable,
                    ' so this check runs even when no count row was found.
                    If dr("AttachCount") = 0 Then
                        appropriate = True
                    Else
                        Dim proj As Project = ProjectService.Mapper.Find(dr("ProjectID"))
                        Dim att As DataSet = AttachmentService.GetAllAttachmentsForProject(CInt(dr("ProjectID")), Me.CurrentUser)
                        If att.Tables(0).Rows.Count = 0 Then
                            appropriate = True
                        End If
                    End If

                    If appropriate Then
                        hlA.ImageUrl = "images\empty.gif"
                        hlA.CssClass = "special"
                        hlA.Enabled = False
                        hlA.ToolTip = ""
                    Else
                        ' For project 15 this produces "javascript: OpenAttachments(15,2);".
                        hlA.NavigateUrl = String.Format("javascript: OpenAttachments({0},{1});", dr("ProjectID"), 2)
                    End If

                    If (canAddProjects) Then
                        bD.Visible = True
                        ' The client-side btnDuplicate_Click receives the project ID, and its
                        ' return value decides whether the click posts back.
                        bD.Attributes.Add("onclick", "return btnDuplicate_Click(" & dr("ProjectID") & ");")
                    Else
                        bD.Visible = False
                    End If

                    ' The first permission row for the project is used; if there is none, the
                    ' buttons keep whatever state the count checks gave them.
                    Dim drs As DataRow() = permTable.Select("ProjectID = " & dr("ProjectID"))
                    If drs.Length <> 0 Then
                        Dim pr As PermissionSet = PermissionSet.FromXml(drs(0)("Security"))
                        ' A button is blanked unless the user holds either the view-all or the
                        ' view-own right for that kind of item.
                        If Not ((pr.GetPermission("ViewAllTasks") Or pr.GetPermission("ViewOwnTasks"))) Then
                            If bT.Visible = True Then
                                bT.ImageUrl = "images\empty.gif"
                                bT.Enabled = False
                                bT.ToolTip = ""
                            End If
                        End If
                        If Not ((pr.GetPermission("ViewAllBugs") Or pr.GetPermission("ViewOwnBugs"))) Then
                            If bB.Visible = True Then
                                bB.ImageUrl = "images\empty.gif"
                                bB.Enabled = False
                                bB.ToolTip = ""
                            End If
                        End If

                        If Not ((pr.GetPermission("ViewAllRequests") Or pr.GetPermission("ViewOwnRequests"))) Then
                            If bR.Visible = True Then
                                bR.ImageUrl = "images\empty.gif"
                                bR.Enabled = False
                                bR.ToolTip = ""
                            End If
                        End If
                    End If


                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' The project ID is read from the first cell's hyperlink by splitting its URL on "=" and
    ''' taking the second piece; for "x.aspx?id=15" that is "15". The ID is stored as the target
    ''' page's dropdown selection before redirecting.
    ''' </summary>
    Private Sub ProjectsGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles ProjectsGrid.ItemCommand
        Dim args As String() = Nothing

        Select Case e.CommandName
            Case "taskList"
                Dim link As String = CType(e.Item.Cells(0).Controls(0), HyperLink).NavigateUrl
                args = link.Split(New Char() {CType("=", Char)})
                createStorageItem("~ddlProjects~ASP.TaskNav2_aspx", args(1), "TaskNav2_aspx")

                Response.Redirect("TaskNav2.aspx")
            Case "bugList"
                Dim link As String = CType(e.Item.Cells(0).Controls(0), HyperLink).NavigateUrl
                args = link.Split(New Char() {CType("=", Char)})
                createStorageItem("~ddlProject~ASP.BugList_aspx", args(1), "BugList_aspx")

                Response.Redirect("BugList.aspx")
            Case "reqList"
                Dim link As String = CType(e.Item.Cells(0).Controls(0), HyperLink).NavigateUrl
                args = link.Split(New Char() {CType("=", Char)})
                createStorageItem("~ddlProject~ASP.RequestList_aspx", args(1), "RequestList_aspx")

                Response.Redirect("RequestList.aspx")
        End Select

    End Sub
#End Region

    ''' <summary>
    ''' Binding is done here, after click and command handlers have run, so a duplicated project and
    ''' the current filter are already in the list that is shown.
    ''' </summary>
    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        NewProjectButton.Enabled = canAddProjects
        ImportProjectButton.Enabled = canAddProjects
        bindProjectList()
    End Sub

#Region " Button clicks "

    Private Sub NewProjectButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewProjectButton.Click
        Response.Redirect("ProjectDetails.aspx")
    End Sub

    ''' <summary>
    ''' The postback alone does the refresh: Page_Load reapplies the filters and PreRender binds the
    ''' grid again.
    ''' </summary>
    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRefresh.Click

    End Sub

    Private Sub ImportProjectButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImportProjectButton.Click
        ' Passing True ends the current response straight after the redirect.
        Response.Redirect("ProjectImportFile.aspx", True)
    End Sub

    Private Sub ProjectsGrid_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles ProjectsGrid.ItemDataBound

    End Sub

#End Region

End Class
