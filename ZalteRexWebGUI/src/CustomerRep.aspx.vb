' Code-behind for a customer report page that shows either a summary (two grids) or a detailed
' timesheet (one grid) for a date range and a project. On a first visit it clears persisted filter
' values, fills the project list and defaults the range to the current month. On every request it
' validates the inputs, puts reversed dates in order and binds the chosen report. The print link's
' visibility then decides whether the grids, export link and icons or the no-data table are shown.
' Grid event handlers added during binding style the total columns and footer cells at render
' time.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Reports
Imports ZalteRex.BusinessLogic.Entities

Partial Class CustomerRep
    Inherits LocalizedPage


#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Init runs before view state is loaded, so turning it off here means the Visible values set
    ''' in Page_Load for these tables are not carried into the next postback.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        Me.tableNoData.EnableViewState = False
        Me.tableList.EnableViewState = False
    End Sub

#End Region
    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only a fresh navigation, neither a postback nor a return to the page, wipes the
        ' persisted filter values.
        If (Not (Me.IsPostBack)) And (Not Me.IsGoingBack) Then
            Me.PagePersistentObject("filtered") = Nothing
            Me.PagePersistentObject("fromDate.Text") = Nothing
            Me.PagePersistentObject("toDate.Text") = Nothing
            Me.PagePersistentObject("listProject.Value") = Nothing
        End If

        ' Client-side ChangeType gets 0 for the summary type and 1 for the detailed type, the same
        ' numbers the print URLs send as RType.
        Me.radioButtonReportTypeProjectSummary.Attributes.Add("onclick", "ChangeType(0)")
        Me.radioButtonReportDetailedTS.Attributes.Add("onclick", "ChangeType(1)")

        ' Filling the list only once lets its items and selection come back from view state on
        ' postbacks instead of being added again.
        If Not Me.IsPostBack Then
            BindProjectList()
            BindTime()
        End If
        ' Every validator is checked here by hand. On the first failure the method returns before
        ' binding, so the visibility block below does not run and both tables keep their markup
        ' defaults.
        Dim wr As IValidator
        For Each wr In Me.Validators
            wr.Validate()
            If Not wr.IsValid Then
                hlPrintReport.Visible = False
                PrinterIcon.Visible = False
                Exit Sub
            End If
        Next
        ' Reversed dates are swapped before binding.
        SwapReversedDates()
        If radioButtonReportTypeProjectSummary.Checked Then
            BindSummaryReport()
        Else
            BindDetailedTS()
        End If
        ' hlPrintReport.Visible, set by the bind methods, is true only when there is data, so it
        ' drives every dependent control.
        tableList.Visible = hlPrintReport.Visible
        PrinterIcon.Visible = hlPrintReport.Visible

        hlExport.Visible = hlPrintReport.Visible
        ' The export link reuses the print URL and adds an html export flag.
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
        ExportIcon.Visible = hlPrintReport.Visible


        labelFor.Text = listProject.SelectedItem.ToString
        tableNoData.Visible = Not hlPrintReport.Visible
    End Sub

    Private Sub BindProjectList()
        ' The first entry has value 0, so ProjID is 0 when "All Projects" is selected.
        listProject.Items.Add(New ListItem("All Projects", 0))

        ' Only projects the current user may see in customer reports are listed.
        Dim projects As ProjectCollection = PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.CustomerReport)
        Dim pr As Project
        For Each pr In projects
            listProject.Items.Add(New ListItem(pr.Name, pr.ID))
        Next
    End Sub

    ''' <summary>
    ''' The range covers the whole current month. Day 1 of month M plus one month gives day 1 of
    ''' M+1, and going back one day gives the last day of M, which handles 28 to 31 day months.
    ''' </summary>
    Protected Sub BindTime()
        Dim monthFrom, monthTo As DateTime

        monthFrom = New DateTime(Now.Year, Now.Month, 1)
        monthTo = monthFrom.AddMonths(1)

        fromDate.Date = monthFrom
        toDate.Date = monthTo.AddDays(-1)
    End Sub


    Private Sub BindDetailedTS()
        Dim RDS_detailed As New RDS_CustomerRepDetailed
        Dim grid As New ReportTemplate(RDS_detailed, Me.grid1)

        'set parameters

        RDS_detailed.ParamValue("dtFrom") = DateTime.Parse(fromDate.Date)

        RDS_detailed.ParamValue("dtTo") = DateTime.Parse(toDate.Date)

        ' The data source receives both the allowed project IDs and the selected ProjID, so the
        ' results stay within the user's permitted projects.
        RDS_detailed.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.CustomerReport))

        RDS_detailed.ParamValue("ProjID") = listProject.SelectedValue
        grid.AddGroup("ProjectID", "ProjectTitle")

        ' These zero-based indexes are read by the MakeStyle_Specialy handlers. Only
        ' MakeStyle_Specialy_BeforeLast is attached below, so only index 5 is applied.
        Me.columnNeedForStyle_Specialy_Last = 7
        Me.columnNeedForStyle_Specialy_BeforeLast = 5

        ' PreRender handlers run after grid.Bind, when the grid's rows and columns exist.
        AddHandler Me.grid1.PreRender, AddressOf Me.MakeStyle_LastColumn
        AddHandler Me.grid1.PreRender, AddressOf Me.MakeStyle_Specialy_BeforeLast
        AddHandler Me.grid1.ItemDataBound, AddressOf DisplayTotalItem

        grid.Bind(True)
        ' ProjName carries the selected item's value, which is the project ID or 0, not its
        ' display name.
        Me.hlPrintReport.NavigateUrl = "CustRepPrint.aspx?RType=1&DFrom=" + fromDate.Date + "&DTo=" + toDate.Date _
            + "&ProjName=" + listProject.SelectedItem.Value + "&UserID=" + Me.CurrentUser.UserID.ToString
        labelReportTypeTitle.Text = Me.getLocalizedString("{TITLE_CUSTOMERTIME}")
        hlPrintReport.Visible = Not ReportsHelper.IsGridEmpty(grid1)
    End Sub

    Private columnNeedForStyle_Specialy_Last As Integer
    Private columnNeedForStyle_Specialy_BeforeLast As Integer

    Private Sub BindSummaryReport()
        BindCustomerSummaryReport()
        BindUserSummaryOnTaskType()
        ReportsHelper.TwoReportGrids(grid1, grid2)
        ' The print link shows only when both grids have rows. Or evaluates both checks.
        hlPrintReport.Visible = Not (ReportsHelper.IsGridEmpty(grid2) Or ReportsHelper.IsGridEmpty(grid1))
    End Sub

    Private Sub BindCustomerSummaryReport()


        Dim RDS_summary As New RDS_CustomerRepSummary
        Dim grid As New ReportTemplate(RDS_summary, Me.grid1)

        'set parameters

        RDS_summary.ParamValue("dtFrom") = DateTime.Parse(fromDate.Date)

        RDS_summary.ParamValue("dtTo") = DateTime.Parse(toDate.Date)

        RDS_summary.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.CustomerReport))

        RDS_summary.ParamValue("ProjID") = listProject.SelectedValue

        AddHandler Me.grid1.PreRender, AddressOf Me.MakeStyle_LastColumn
        AddHandler Me.grid1.PreRender, AddressOf Me.MakeStyle_BeforeLastColumn
        AddHandler Me.grid1.ItemDataBound, AddressOf DisplayTotalItem
        grid.AddGroup("ProjectID", "ProjectTitle")
        grid.Bind(True)
        Me.hlPrintReport.NavigateUrl = "CustRepPrint.aspx?RType=0&DFrom=" + fromDate.Date + "&DTo=" + toDate.Date _
        + "&ProjName=" + listProject.SelectedItem.Value + "&UserID=" + Me.CurrentUser.UserID.ToString

        labelReportTypeTitle.Text = Me.getLocalizedString("{TITLE_CUSTOMERSUMMARY}")
    End Sub

    Private Sub BindUserSummaryOnTaskType()
        Dim RDS_userSummaryOnTaskTypes As New RDS_CustomerRepSummaryOnTaskTypes
        Dim grid As New ReportTemplate(RDS_userSummaryOnTaskTypes, Me.grid2)

        'set parameters

        RDS_userSummaryOnTaskTypes.ParamValue("dtFrom") = DateTime.Parse(fromDate.Date)

        RDS_userSummaryOnTaskTypes.ParamValue("dtTo") = DateTime.Parse(toDate.Date)

        RDS_userSummaryOnTaskTypes.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.CustomerReport))
        RDS_userSummaryOnTaskTypes.ParamValue("ProjID") = listProject.SelectedValue
        ' This grid has no print URL or title of its own; those come from
        ' BindCustomerSummaryReport.
        grid.AddGroup("ProjectID", "ProjectTitle")

        AddHandler Me.grid2.PreRender, AddressOf Me.MakeStyle_LastColumn
        AddHandler Me.grid2.ItemDataBound, AddressOf DisplayTotalItem
        grid.Bind(True)
    End Sub


    Private Sub SwapReversedDates()
        ' An empty box skips the comparison, because parsing an empty string would throw.
        If fromDate.Date <> "" And toDate.Date <> "" Then
            ' Example: a from date on the 20th and a to date on the 5th of the same month compare
            ' greater than 0, so the two strings are exchanged.
            If DateTime.Compare(DateTime.Parse(fromDate.Date), DateTime.Parse(toDate.Date)) > 0 Then
                ' если dateFromBox >dateToBox => меняем значения местами
                Dim tempDate As String = toDate.Date

                toDate.Date = fromDate.Date
                fromDate.Date = tempDate
            End If
        End If
    End Sub

    ''' <summary>
    ''' Postback events fire after Page_Load, so the dates were already bound and swapped by then.
    ''' This handler mainly stores the parsed dates in the page's persistent objects.
    ''' </summary>
    Protected Sub ButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonRefresh.Click
        SwapReversedDates()

        If fromDate.Date.Trim <> "" Then
            Me.PagePersistentObject("fromDate.Text") = DateTime.Parse(fromDate.Date)
        End If
        If toDate.Date.Trim <> "" Then
            Me.PagePersistentObject("toDate.Text") = DateTime.Parse(toDate.Date)
        End If
    End Sub

    ''' <summary>
    ''' Sets the totals style on the last column only when the grid has rows. It removes itself only
    ''' in that case, unlike the handlers below, which always remove themselves.
    ''' </summary>
    Protected Sub MakeStyle_LastColumn(ByVal sender As Object, ByVal e As System.EventArgs)
        If DirectCast(sender, DataGrid).Items.Count >= 1 Then
            CType(DirectCast(sender, DataGrid).Columns(DirectCast(sender, DataGrid).Columns.Count - 1).ItemStyle, System.Web.UI.WebControls.Style).CssClass = "report-text-totalSummary"
            RemoveHandler DirectCast(sender, DataGrid).PreRender, AddressOf Me.MakeStyle_LastColumn
        End If
    End Sub

    Protected Sub MakeStyle_BeforeLastColumn(ByVal sender As Object, ByVal e As System.EventArgs)
        If DirectCast(sender, DataGrid).Items.Count >= 1 Then
            ' Count - 2 is the column just before the total column.
            CType(DirectCast(sender, DataGrid).Columns(DirectCast(sender, DataGrid).Columns.Count - 2).ItemStyle, System.Web.UI.WebControls.Style).CssClass = "report-text-total"
        End If
        RemoveHandler DirectCast(sender, DataGrid).PreRender, AddressOf Me.MakeStyle_BeforeLastColumn
    End Sub
    Protected Sub MakeStyle_Specialy_BeforeLast(ByVal sender As Object, ByVal e As System.EventArgs)
        If DirectCast(sender, DataGrid).Items.Count >= 1 Then
            ' Uses the fixed index stored by BindDetailedTS instead of counting from the end.
            CType(DirectCast(sender, DataGrid).Columns(Me.columnNeedForStyle_Specialy_BeforeLast).ItemStyle, System.Web.UI.WebControls.Style).CssClass = "report-text-total"
        End If
        RemoveHandler DirectCast(sender, DataGrid).PreRender, AddressOf Me.MakeStyle_Specialy_BeforeLast
    End Sub
    Protected Sub MakeStyle_Specialy_Last(ByVal sender As Object, ByVal e As System.EventArgs)
        If DirectCast(sender, DataGrid).Items.Count >= 1 Then
            CType(DirectCast(sender, DataGrid).Columns(Me.columnNeedForStyle_Specialy_Last).ItemStyle, System.Web.UI.WebControls.Style).CssClass = "report-text-totalSummary"
        End If
        RemoveHandler DirectCast(sender, DataGrid).PreRender, AddressOf Me.MakeStyle_Specialy_Last
    End Sub

    Private Sub DisplayTotalItem(ByVal sender As Object, ByVal e As DataGridItemEventArgs)

        ' The Cells.Count check skips rows whose cells are merged into one, where the column-based
        ' indexes below would not fit.
        If e.Item.Cells.Count > 1 Then

            If e.Item.ItemType = ListItemType.Footer Then
                ' With 6 columns, cell 4 gets the "Total: " label and cell 5, the total column,
                ' gets the footer total class.
                e.Item.Cells(DirectCast(sender, DataGrid).Columns.Count - 2).Text = "Total: "
                CType(e.Item.Cells(DirectCast(sender, DataGrid).Columns.Count - 2), WebControls.WebControl).CssClass = "report-text-footerTotal"
                CType(e.Item.Cells(DirectCast(sender, DataGrid).Columns.Count - 1), WebControls.WebControl).CssClass = "report-footer-total"
                ' After the first footer the handler detaches, so each grid labels only one
                ' footer.
                RemoveHandler DirectCast(sender, DataGrid).ItemDataBound, AddressOf Me.DisplayTotalItem
            End If
        End If
    End Sub
End Class
