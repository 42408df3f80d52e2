Option Explicit On

Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem

Public Class RequestList
    Inherits DataListPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Recomputed on every load from the create right for requests, because page fields are not
    ''' kept between requests.
    ''' </summary>
    Private canAddRequests As Boolean

    ''' <summary>
    ''' Handed to attachObjects as a delegate, so the list-right check for requests is made for
    ''' whichever user the base page queries with.
    ''' </summary>
    Private Function checkMyPermissions(ByVal queryUser As User) As Boolean
        Return PermissionService.CanList(queryUser, ObjectTypeEnum.Request)
    End Function

    ''' <summary>
    ''' Handed to attachObjects as a factory; it returns a fresh TaskFilter on each call, which
    ''' matches the TaskFilter fields registered in bindFilters.
    ''' </summary>
    Private Function acquireRequestFilter() As Filter
        Return New TaskFilter
    End Function

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stored in session so that detail pages can send the user back to this list.
        Session("goBackUrl") = "RequestList.aspx"
        InitIterator(IteratedPage.PageTypeEnum.Task)

        canAddRequests = PermissionService.CanCreateRight(CurrentUser, ObjectTypeEnum.Request)

        ' The grid, its no-data table, the mapper, the list method, the permission check and the
        ' filter factory are registered on every load, postbacks included, since none of this
        ' wiring survives between requests.
        attachObjects(dgMyReq, nodataTable, New Integer() {}, TaskService.Mapper, AddressOf TaskService.RequestRequestList, AddressOf checkMyPermissions, AddressOf acquireRequestFilter)

        bindFilters()

        ' The default sort is set only on the first load, so later postbacks keep whatever sort
        ' the base page holds.
        If Not IsPostBack Then
            SortField = "CreationDate"
        End If

        ' On postbacks the filter values are applied to the grid before the event handlers and
        ' PreRender run.
        If IsPostBack Then
            OnFilterValueChanged(dgMyReq)
        End If

        RichGridPagersMyReq.GridSource = dgMyReq
    End Sub

    Private Sub bindFilters()

        With FilterList
            .AddFilter(ddlAssigned, TaskFilter.FilterField.AssignedTo)
            .AddFilter(ddlProject, TaskFilter.FilterField.ProjectID)
            .AddFilter(ddlStatus, TaskFilter.FilterField.Status)
            .AddFilter(FromD, TaskFilter.FilterField.FromDate)
            .AddFilter(ToD, TaskFilter.FilterField.ToDate)
            .AddFilter(ddlCustomer, TaskFilter.FilterField.Customer, AddressOf getCustomerListForFilter)
        End With

    End Sub

    ''' <summary>
    ''' Keys sort ascending, so 0 ("all items") comes first and Int32.MaxValue ("without customer")
    ''' comes last; customers 5 and 12 give the order 0, 5, 12, MaxValue.
    ''' </summary>
    Private Function getCustomerListForFilter() As SortedList
        Dim userList As New SortedList
        userList.Add(0, RM.GetResourceString("all_items"))
        Dim dt As DataTable = CustomerService.RequestList(CurrentUser)
        ' With no table, the list holds only the two fixed entries.
        If Not dt Is Nothing Then
            Dim dr As DataRowView
            For Each dr In dt.DefaultView
                userList.Add(dr("CustomerID"), dr("CompanyName"))
            Next
        End If
        userList.Add(Int32.MaxValue, RM.GetResourceString("without_customer"))
        Return userList
    End Function

    ''' <summary>
    ''' Called from PreRender, after the postback events, so the grid and pagers show the current
    ''' filter and sort.
    ''' </summary>
    Private Sub bindRequestList()
        Bind(dgMyReq)
        RichGridPagersMyReq.Bind()
    End Sub

    Private Sub Page_DataGot(ByVal sender As Object, ByVal e As ZalteRex.Common.DataGotEventArgs) Handles Me.DataGot
    End Sub

    ''' <summary>
    ''' Holds the TaskID of the last row built in this request, starting at 0, so that consecutive
    ''' rows for the same request show their links only once.
    ''' </summary>
    Private prevReqId As Int32

    Private Sub dgMyReq_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMyReq.ItemCreated
        Dim dgi As DataGridItem = e.Item
        ' Only data rows are handled; header, footer and pager items are skipped, as are rows
        ' rebuilt when no data source is set.
        If dgi.ItemType = ListItemType.AlternatingItem Or dgi.ItemType = ListItemType.Item Then
            If Not dgMyReq.DataSource Is Nothing Then
                Dim dr As DataRowView = DirectCast(e.Item.DataItem, DataRowView)

                ' Both links live in the seventh column (index 6) of the grid template.
                Dim linkAttachments As HyperLink = CType(e.Item.Cells(6).FindControl("hlAttachments"), HyperLink)
                Dim linkMessages As HyperLink = CType(e.Item.Cells(6).FindControl("hlMessages"), HyperLink)

                ' For rows with TaskIDs 7, 7, 9, the first row for 7 and the row for 9 can show
                ' links, while the second row for 7 has both hidden.
                If prevReqId <> dr("TaskID") Then
                    If dr("AttachCount") > 0 Then
                        linkAttachments.Visible = True
                        linkAttachments.NavigateUrl = String.Format("javascript: OpenAttachments({0},{1});", dr("TaskID"), CType(ZalteRex.PermissionSystem.ObjectTypeEnum.Request, Integer))
                    End If

                    If dr("MessageCount") > 0 Then
                        linkMessages.Visible = True
                        linkMessages.NavigateUrl = String.Format("javascript: OpenMsgBoard({0},{1});", dr("TaskID"), Convert.ToInt32(ZalteRex.PermissionSystem.ObjectTypeEnum.Task))
                    End If
                    ' Updated only when a new TaskID starts, so every later row with the same ID
                    ' falls into the Else branch.
                    prevReqId = CType(dr("TaskID"), Int32)
                Else
                    linkAttachments.Visible = False
                    linkMessages.Visible = False
                End If
            End If
        End If
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnRefresh.Click
    End Sub

    Private Sub NewReqBtn_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles NewReqBtn.Click
        Response.Redirect("TaskDetails.aspx?pgtype=request")
    End Sub

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' The button is enabled from the global create right, which is separate from the right
        ' stored in canAddRequests.
        NewReqBtn.Enabled = PermissionService.GlobalCanCreate(CurrentUser, ObjectTypeEnum.Request)
        bindRequestList()
    End Sub


End Class
