' Renders a resource report for one selected user over a date range, either as a summary in two
' grids (by project and by task type) or as a detailed listing grouped by entry date. Page_Load
' checks the report right, fills the user list and default range on first load, and validates the
' input. It then puts the dates in order and calls the summary or detailed binder according to the
' radio buttons. Each binder sets parameters on an RDS_ data source, wraps it with a grid in a
' ReportTemplate, hooks footer and column-style handlers, binds, and sets the print link. The
' export link, title labels and no-data table are all derived from that link afterwards.
Imports ZalteRex.Reports
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.PermissionSystem
Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class ResourcesRep
    Inherits ZalteRex.Common.LocalizedPage

    ''' <summary>
    ''' Set on each load that passes validation and used only to choose between the summary and
    ''' detailed binders.
    ''' </summary>
    Private bSummary As Boolean

    ''' <summary>
    ''' User whose time the report covers, found from the selected list item; distinct from
    ''' CurrentUser, the viewer, whose ID is sent as QUserID.
    ''' </summary>
    Private curuser As ZalteRex.BusinessLogic.Entities.User

    'Variables needed for Column Hidden related processing
#Region "Column hidden related variables"
    Private columnNeedForStyle_Specialy_Last As Integer
    ''' <summary>
    ''' Index of the detailed grid's column that gets the total style; BindDetailedReports sets it
    ''' before MakeStyle_Specialy_BeforeLast reads it at PreRender.
    ''' </summary>
    Private columnNeedForStyle_Specialy_BeforeLast As Integer
#End Region

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Fetched here only for the access check; each binder fetches the project list again for
        ' its own parameter.
        Dim projects As ProjectCollection = ZalteRex.PermissionSystem.PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport)
        ' The page's ChangeType script receives 0 for summary and 1 for detailed.
        rbReportTypeSummary.Attributes.Add("onclick", "ChangeType(0)")
        rbTypeReportDetailed.Attributes.Add("onclick", "ChangeType(1)")

        ' Redirect ends the request, so a denied viewer never reaches any binding.
        If PermissionService.ProjectDemandListReportRight(CurrentUser, ReportTypeEnum.ResourceReport, projects) = SecurityDemandListResultEnum.Denied Then
            Response.Redirect("AccessDenied.aspx")
        End If
        ' The list and default range are filled only on the first request, so postbacks keep the
        ' posted selection and dates.
        If Not IsPostBack Then
            BindUsers()
            BindRange()
        End If

        Dim validator As IValidator
        ' A single item valued 0 is the placeholder BindUsers adds when it finds no users; the
        ' page then shows the no-data message and stops. And does not short-circuit, so CDbl runs
        ' on the selected value even when several items exist.
        If listUser.Items.Count = 1 And CDbl(listUser.SelectedValue) = 0 Then
            tableNoData.Visible = True
            noUsers.Visible = True
            hlPrintReport.Visible = False
            PrinterIcon.Visible = False
            listUser.Enabled = False
            Exit Sub
        Else
            listUser.Enabled = True
            noUsers.Visible = False
            curuser = CType(UserService.Mapper.Find(listUser.SelectedItem.Value), ZalteRex.BusinessLogic.Entities.User)
            ' All validators run first; the second pass stops at the first invalid one, hiding the
            ' print link and icon and showing the no-data table.
            For Each validator In Validators
                validator.Validate()
            Next
            For Each validator In Validators
                If Not validator.IsValid Then
                    hlPrintReport.Visible = False
                    PrinterIcon.Visible = False
                    tableNoData.Visible = True
                    Exit Sub
                End If
            Next
        End If

        hlPrintReport.Visible = True
        PrinterIcon.Visible = True

        If (rbReportTypeSummary.Checked) Then
            bSummary = True
        Else
            bSummary = False
        End If

        ' When both dates are filled and from is later than to, they are swapped, e.g. from the
        ' 10th and to the 1st become from the 1st and to the 10th, so the binders always get an
        ' ascending range.
        If (CStr(fromDate.Date) <> "" And CStr(toDate.Date) <> "") Then
            If (DateTime.Parse(fromDate.Date) > DateTime.Parse(toDate.Date)) Then
                Dim tmp As String = CStr(toDate.Date)
                toDate.Date = fromDate.Date
                fromDate.Date = tmp
            End If
        End If

        If bSummary Then
            BindSummaryReports()
        Else
            BindDetailedReports()
        End If
        ' The export link reuses the print URL with an export flag, so it is shown only when the
        ' binder showed the print link.
        hlExport.Visible = hlPrintReport.Visible
        ExportIcon.Visible = hlExport.Visible
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"


        ' Title labels and the no-data table follow the print link, which the binders show only
        ' when a grid has rows.
        labelTitle.Visible = hlPrintReport.Visible
        labelFor.Visible = hlPrintReport.Visible
        tableNoData.Visible = Not hlPrintReport.Visible

    End Sub


    ''' <summary>
    ''' Fills the dropdown, sorted by name, with the name as text and the user ID as value. With no
    ''' users it adds a placeholder valued 0 and disables type selection and refresh, a state
    ''' Page_Load detects.
    ''' </summary>
    Private Sub BindUsers()
        Dim dt As DataTable = UserService.RequestUsersWithTimeEntries(CurrentUser)
        dt.DefaultView.Sort = "AssignedToName"
        For Each dr As DataRowView In dt.DefaultView
            listUser.Items.Add(New ListItem(CType(dr("AssignedToName"), String), CType(dr("AssignedToId"), String)))
        Next
        If listUser.Items.Count = 0 Then
            listUser.Items.Add(New ListItem("{NOUSERSMSG}", CStr(0)))
            rbReportTypeSummary.Enabled = False
            rbTypeReportDetailed.Enabled = False
            buttonRefresh.Enabled = False
        Else
            rbReportTypeSummary.Enabled = True
            rbTypeReportDetailed.Enabled = True
            buttonRefresh.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Defaults to the current calendar month: from is day 1, and to is day 1 plus one month minus
    ''' one day, e.g. day 30 in a 30-day month. Both are stored as strings in the current culture's
    ''' format.
    ''' </summary>
    Private Sub BindRange()
        Dim fDate As Date = New Date(Now.Year, Now.Month, 1)
        fromDate.Date = CStr(fDate)
        toDate.Date = CStr(fDate.AddMonths(1).AddDays(-1))
    End Sub

    ''' <summary>
    ''' Binds both grids, lets TwoReportGrids adjust them together, and shows the print link unless
    ''' both grids are empty; RType 1 marks summary, as RType 2 marks detailed below.
    ''' </summary>
    Private Sub BindSummaryReports()
        BindUserSummaryReport()
        BindUserSummaryOnTaskType()

        ZalteRex.Reports.ReportsHelper.TwoReportGrids(grid1, grid2)

        hlPrintReport.Visible = Not (ReportsHelper.IsGridEmpty(grid1) And ReportsHelper.IsGridEmpty(grid2))
        hlPrintReport.NavigateUrl = "ResourcesPrint.aspx?RType=" & CStr(1) & "&DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&UserID=" & CStr(curuser.UserID) & "&QUserID=" & CStr(CurrentUser.UserID)
        PrinterIcon.Visible = hlPrintReport.Visible

    End Sub

    ''' <summary>
    ''' Per-project summary in grid1. A blank date resets the range to the current month, because
    ''' DateTime.Parse throws on an empty string.
    ''' </summary>
    Private Sub BindUserSummaryReport()
        Dim ds As New RDS_ResourceUserSummary
        Dim report As New ReportTemplate(ds, grid1)

        'summary  level group  for todos

        report.AddGroup(New String() {"ProjectID", "ProjectTitle"})

        ds.ParamValue("userid") = curuser.UserID

        If (fromDate.Date.Trim() = "" Or toDate.Date.Trim() = "") Then
            BindRange()
        End If
        ds.ParamValue("stdate") = DateTime.Parse(fromDate.Date)
        ds.ParamValue("endate") = DateTime.Parse(toDate.Date)

        ' The projects parameter holds the IDs of the projects reportable for the viewer, as an
        ' Object array.
        ds.ParamValue("projects") = CType(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport)), Object())

        ds.ParamValue("showall") = True
        ' Handlers are attached on every bind because each request builds a new page; grid1 gets
        ' both column-style handlers, for its last and second-to-last columns.
        AddHandler grid1.ItemDataBound, AddressOf DisplayTotalItem
        AddHandler grid1.PreRender, AddressOf MakeStyle_LastColumn
        AddHandler grid1.PreRender, AddressOf MakeStyle_BeforeLastColumn
        report.Bind(True)

        labelTitle.Text = getLocalizedString("{TITLE_SUMMARY}")
        labelFor.Text = listUser.SelectedItem.ToString
    End Sub

    ''' <summary>
    ''' Same user, range and projects as the project summary, but grouped by task type into grid2
    ''' with the viewer's ID as QUserID; only the last column is styled here.
    ''' </summary>
    Private Sub BindUserSummaryOnTaskType()
        Dim ds As New RDS_ResourceUserTaskTypes
        Dim report As New ReportTemplate(ds, grid2)

        'summary  level group

        report.AddGroup(New String() {"TaskType"})

        If (fromDate.Date.Trim() = "" Or toDate.Date.Trim() = "") Then
            BindRange()
        End If
        ds.ParamValue("userid") = curuser.UserID
        ds.ParamValue("stdate") = DateTime.Parse(fromDate.Date)
        ds.ParamValue("endate") = DateTime.Parse(toDate.Date)

        ds.ParamValue("projects") = CType(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport)), Object())

        ds.ParamValue("showall") = True
        ds.ParamValue("QUserID") = CurrentUser.UserID

        AddHandler grid2.ItemDataBound, AddressOf DisplayTotalItem
        AddHandler grid2.PreRender, AddressOf MakeStyle_LastColumn
        report.Bind(True)
    End Sub

    ''' <summary>
    ''' Detailed listing in grid1 grouped by entry date. ShowAll follows the viewer's time-entry
    ''' list right: All sets True, Own sets False, and Denied redirects away.
    ''' </summary>
    Private Sub BindDetailedReports()
        Dim ds As New RDS_ResourceDetailed
        Dim report As New ReportTemplate(ds, grid1)

        report.AddGroup(New String() {"EntryDate"})

        If (fromDate.Date.Trim() = "" Or toDate.Date.Trim() = "") Then
            BindRange()
        End If

        ds.ParamValue("UserID") = curuser.UserID
        ds.ParamValue("QUserID") = CurrentUser.UserID
        ds.ParamValue("stdate") = DateTime.Parse(fromDate.Date)
        ds.ParamValue("endate") = DateTime.Parse(toDate.Date)

        ds.ParamValue("projects") = CType(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport)), Object())

        Select Case PermissionService.DemandListRight(CurrentUser, ObjectTypeEnum.TimeEntry)
            Case SecurityDemandListResultEnum.All
                ds.ParamValue("ShowAll") = True
            Case SecurityDemandListResultEnum.Own
                ds.ParamValue("ShowAll") = False
            Case SecurityDemandListResultEnum.Denied
                Response.Redirect("AccessDenied.aspx")
        End Select

#Region "Column hidden"

        ' Column 5 gets the total style in place of the second-to-last column.
        columnNeedForStyle_Specialy_BeforeLast = 5
#End Region

        AddHandler grid1.ItemDataBound, AddressOf DisplayTotalItem
        AddHandler grid1.PreRender, AddressOf MakeStyle_LastColumn
        AddHandler grid1.PreRender, AddressOf MakeStyle_Specialy_BeforeLast

        report.Bind(True)

        hlPrintReport.NavigateUrl = "ResourcesPrint.aspx?RType=" & CStr(2) & "&DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&UserID=" & CStr(curuser.UserID) & "&QUserID=" & CStr(CurrentUser.UserID)
        hlPrintReport.Visible = Not ReportsHelper.IsGridEmpty(grid1)
        PrinterIcon.Visible = hlPrintReport.Visible

        labelTitle.Text = getLocalizedString("{TITLE_DETAILED}")
        labelFor.Text = listUser.SelectedItem.ToString
    End Sub

#Region "Last Column and BeforeLast Column Style"
    ''' <summary>
    ''' Runs at PreRender after binding. An empty grid returns before RemoveHandler, so the handler
    ''' stays attached; otherwise the last column gets the summary total style and the handler
    ''' detaches.
    ''' </summary>
    Private Sub MakeStyle_LastColumn(ByVal sender As Object, ByVal e As System.EventArgs)
        If CType(sender, DataGrid).Items.Count < 1 Then
            Return
        End If
        CType(CType(sender, DataGrid).Columns(CType(sender, DataGrid).Columns.Count - 1), DataGridColumn).ItemStyle.CssClass = "report-text-totalSummary"
        RemoveHandler CType(sender, DataGrid).PreRender, AddressOf MakeStyle_LastColumn
    End Sub
    ''' <summary>
    ''' Same pattern for the column at Columns.Count - 2, which needs at least two columns.
    ''' </summary>
    Private Sub MakeStyle_BeforeLastColumn(ByVal sender As Object, ByVal e As System.EventArgs)
        If CType(sender, DataGrid).Items.Count < 1 Then
            Return
        End If
        CType(CType(sender, DataGrid).Columns(CType(sender, DataGrid).Columns.Count - 2), DataGridColumn).ItemStyle.CssClass = "report-text-total"
        RemoveHandler CType(sender, DataGrid).PreRender, AddressOf MakeStyle_BeforeLastColumn
    End Sub
#End Region
#Region "Last Column and BeforeLast Column Style for Last and BeforeLast columns when HALF hidden Columns in the grid"
    ''' <summary>
    ''' Styles the column at the stored index rather than one counted from the end, and detaches
    ''' even when the grid is empty.
    ''' </summary>
    Protected Sub MakeStyle_Specialy_BeforeLast(ByVal sender As Object, ByVal e As System.EventArgs)
        If CType(sender, DataGrid).Items.Count >= 1 Then
            CType(CType(sender, DataGrid).Columns(columnNeedForStyle_Specialy_BeforeLast), DataGridColumn).ItemStyle.CssClass = "report-text-total"
        End If
        RemoveHandler CType(sender, DataGrid).PreRender, AddressOf MakeStyle_Specialy_BeforeLast
    End Sub
    ''' <summary>
    ''' Counterpart that applies the summary total style at columnNeedForStyle_Specialy_Last.
    ''' </summary>
    Protected Sub MakeStyle_Specialy_Last(ByVal sender As Object, ByVal e As System.EventArgs)
        If CType(sender, DataGrid).Items.Count >= 1 Then
            CType(CType(sender, DataGrid).Columns(columnNeedForStyle_Specialy_Last), DataGridColumn).ItemStyle.CssClass = "report-text-totalSummary"
        End If
        RemoveHandler CType(sender, DataGrid).PreRender, AddressOf MakeStyle_Specialy_Last
    End Sub
#End Region

#Region "Totals"

    ' Totals

    Private Sub DisplayTotalItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' Items with one cell or none are skipped. In the footer, the cell at Columns.Count - 2
        ' gets the Total label and the last cell gets the total style, e.g. cells 4 and 5 with 6
        ' columns. The handler then detaches, since a grid has one footer.
        If e.Item.Cells.Count <= 1 Then
            Exit Sub
        End If
        If e.Item.ItemType = ListItemType.Footer Then

            e.Item.Cells(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 2).Text = "Total: "
            e.Item.Cells(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 2).CssClass = "report-text-footerTotal"
            e.Item.Cells(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 1).CssClass = "report-footer-total"
            RemoveHandler CType(sender, DataGrid).ItemDataBound, AddressOf DisplayTotalItem

        End If
    End Sub

#End Region

End Class
