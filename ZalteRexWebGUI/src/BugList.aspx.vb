' Lists bug tasks in a paged, filterable data grid. Page_Load hands the grid, the no-data table,
' the task mapper, the bug-list request, a permission check and a filter factory to the
' DataListPage base. It then registers the filter controls and reapplies their values on postback.
' Binding happens in PreRender, after postback events have run. While rows are created, attachment
' and message links appear only on the first row of each task ID.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

Public Class BugList
    Inherits DataListPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
    End Sub

    Protected WithEvents lblErr As System.Web.UI.WebControls.Label
    Protected WithEvents NewBugButton As SharedControls.MyImageButton
    Protected WithEvents FromD As JSCalendar.JSCalendarControl
    Protected WithEvents ToD As JSCalendar.JSCalendarControl
    Protected WithEvents ddlProject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlPriority As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlStatus As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnRefresh As SharedControls.MyImageButton
    Protected WithEvents dgMyBugs As System.Web.UI.WebControls.DataGrid
    Protected WithEvents nodataTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ddlAssigned As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents ddlCustomer As System.Web.UI.WebControls.DropDownList
    Protected WithEvents RichGridPagersMyBugs As RichGridPagers
    Dim canAddBugs As Boolean

    ''' <summary>
    ''' Passed to attachObjects as the permission check; it asks whether the user may list Task
    ''' objects.
    ''' </summary>
    Private Function checkMyPermissions(ByVal queryUser As User) As Boolean
        Return PermissionService.CanList(queryUser, ObjectTypeEnum.Task)
    End Function

    ''' <summary>
    ''' Filter factory for attachObjects, returning a new TaskFilter on each call.
    ''' </summary>
    Private Function acquireBugFilter() As Filter
        Return New TaskFilter
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every load, postbacks included.
        Session("goBackUrl") = "BugList.aspx"

        InitIterator(IteratedPage.PageTypeEnum.Task)

        canAddBugs = PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.Task)

        ' Put user code to initialize the page here
        attachObjects(dgMyBugs, nodataTable, New Integer() {}, BusinessLogic.Operations.TaskService.Mapper, AddressOf BusinessLogic.Operations.TaskService.RequestBugList, AddressOf checkMyPermissions, AddressOf acquireBugFilter)
        ' Filters are registered on every request, so they exist before OnFilterValueChanged reads
        ' them on postback.
        bindFilters()

        ' The Title sort is set only on the first request; postbacks keep the current SortField.
        If Not IsPostBack Then SortField = "Title"

        'if page was posted back using filters
        If IsPostBack Then
            OnFilterValueChanged(dgMyBugs)
        End If

        RichGridPagersMyBugs.GridSource = dgMyBugs
    End Sub

    Private Sub bindFilters()
        With FilterList
            .AddFilter(ddlAssigned, TaskFilter.FilterField.AssignedTo)
            .AddFilter(ddlProject, TaskFilter.FilterField.ProjectID)
            .AddFilter(ddlStatus, TaskFilter.FilterField.Status)
            .AddFilter(ddlPriority, TaskFilter.FilterField.Priority)
            .AddFilter(FromD, TaskFilter.FilterField.FromDate)
            .AddFilter(ToD, TaskFilter.FilterField.ToDate)
            ' Unlike the other filters, the customer list gets its items from
            ' getCustomerListForFilter.
            .AddFilter(ddlCustomer, TaskFilter.FilterField.Customer, AddressOf getCustomerListForFilter)
        End With
    End Sub

    ''' <summary>
    ''' Keys are ordered by SortedList: 0 for all items comes first and Integer.MaxValue for no
    ''' customer comes last, with each customer keyed by its ID in between. A customer ID equal to
    ''' either special key would make Add throw on the duplicate key.
    ''' </summary>
    Private Function getCustomerListForFilter() As SortedList
        Dim filterList As New SortedList
        filterList.Add(0, RM.GetResourceString("all_items"))

        Dim filterDT As DataTable = CustomerService.RequestList(CurrentUser)
        ' If the request returns Nothing, the list holds only the two special entries.
        If Not filterDT Is Nothing Then
            Dim row As DataRowView
            For Each row In filterDT.DefaultView
                filterList.Add(row("CustomerID"), row("CompanyName"))
            Next
        End If
        filterList.Add(Integer.MaxValue, RM.GetResourceString("without_customer"))

        Return filterList
    End Function

    Private Sub bindBugList()
        Bind(dgMyBugs)
        RichGridPagersMyBugs.Bind()
    End Sub

    Private Sub Page_DataGot(ByVal sender As Object, ByVal e As ZalteRex.Common.DataGotEventArgs)
    End Sub

    ''' <summary>
    ''' Keeps the last TaskID shown across rows of one request, so repeated rows of the same task
    ''' can hide their links; it starts at 0.
    ''' </summary>
    Private prevBugId As Integer
    Private Sub dgMyBugs_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) _
        Handles dgMyBugs.ItemCreated
        Dim item As DataGridItem = e.Item
        ' Add client event to the item.
        If ((item.ItemType = ListItemType.Item) Or (item.ItemType = ListItemType.AlternatingItem)) Then
            ' DataSource is Nothing when items are rebuilt from view state on postback, so rows
            ' get link setup only while binding.
            If Not dgMyBugs.DataSource Is Nothing Then
                Dim rowv As DataRowView = CType(e.Item.DataItem, DataRowView)
                ' Column index 7 holds the attachment and message links.
                Dim hlAttachment As HyperLink = CType(CType(item.Cells(7), WebControls.TableCell).FindControl("hlAttachments"), HyperLink)
                Dim hlMessage As HyperLink = CType(CType(item.Cells(7), WebControls.TableCell).FindControl("hlMessages"), HyperLink)

                ' For task IDs 12, 12, 13, the first 12 shows its links, the second hides them,
                ' and 13 shows them again. A count of 0 leaves that link as the template sets it.
                If prevBugId <> rowv("TaskID") Then
                    If rowv("AttachCount") > 0 Then
                        hlAttachment.Visible = True
                        ' The second script argument is always 1.
                        hlAttachment.NavigateUrl = String.Format("javascript: OpenAttachments({0},{1});", rowv("TaskID"), 1)
                    End If

                    If rowv("MessageCount") > 0 Then
                        hlMessage.Visible = True
                        hlMessage.NavigateUrl = String.Format("javascript: OpenMsgBoard({0},{1});", rowv("TaskID"), Convert.ToInt32(1))
                    End If
                    prevBugId = rowv("TaskID")
                Else
                    hlAttachment.Visible = False
                    hlMessage.Visible = False
                End If

            End If
        End If
        item = Nothing
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRefresh.Click
    End Sub


    Private Sub NewBugButton_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewBugButton.Click
        Response.Redirect("TaskDetails.aspx?pgtype=bug")
    End Sub

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Binding here uses the sort and filter state after filter changes and click handlers have
        ' run.
        bindBugList()
        ' This uses GlobalCanCreate, which differs from the CanCreateRight check in Page_Load.
        NewBugButton.Enabled = PermissionService.GlobalCanCreate(CurrentUser, ObjectTypeEnum.Task)

    End Sub

End Class
