' Builds one of two request reports into gridReqs: a time-spent summary grouped by project, or a
' list of all requests. The report is filtered by a date range and a project dropdown. Each load
' validates the inputs, swaps reversed dates, then binds the report picked by the radio buttons
' and attaches grid PreRender and ItemDataBound handlers for column styles and a footer total. The
' bind methods set the print link's URL, and the export link, icons and titles then follow whether
' the grid came out empty. Stored filter values are cleared on a fresh visit and saved by the
' refresh button only for the all-requests view.
Imports ZalteRex.BusinessLogic.Entities
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.PermissionSystem
Imports SharedControls
Imports ZalteRex.DataFacade
Imports ZalteRex.Common

Public Class ReqsRep
    Inherits LocalizedPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents labelFor As Global.System.Web.UI.WebControls.Label
    Protected WithEvents hlPrintReport As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents labelReportTypeTitle As Global.System.Web.UI.WebControls.Label
    Protected WithEvents PrinterIcon As Global.System.Web.UI.WebControls.Image
    Protected WithEvents ExportIcon As Global.System.Web.UI.WebControls.Image
    Protected WithEvents buttonRefresh As Global.SharedControls.MyImageButton
    Protected WithEvents fromDate As Global.JSCalendar.JSCalendarControl
    Protected WithEvents toDate As Global.JSCalendar.JSCalendarControl
    Protected WithEvents listProject As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents radioButtonReportTypeTime As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents radioButtonReportTypeAllReqs As Global.System.Web.UI.WebControls.RadioButton
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents vsSumm As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents hlExport As Global.System.Web.UI.WebControls.HyperLink
    Protected WithEvents gridReqs As Global.System.Web.UI.WebControls.DataGrid

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_PreRender1(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.PreRender


    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' On a fresh entry that is neither a postback nor a return through IsGoingBack, the stored
        ' filter values are cleared so an earlier filter does not carry over.
        If Not IsPostBack And Not IsGoingBack Then

            PagePersistentObject("filtered") = Nothing
            PagePersistentObject("fromDate.Text") = Nothing
            PagePersistentObject("toDate.Text") = Nothing
            PagePersistentObject("projectList.Value") = Nothing

        End If

        ' The client-side ChangeType receives 0 for the time report and 1 for the all-requests
        ' report.
        radioButtonReportTypeTime.Attributes.Add("onclick", "ChangeType(0)")
        radioButtonReportTypeAllReqs.Attributes.Add("onclick", "ChangeType(1)")

        If Not (Page.IsPostBack) Then


            ' Projects and the default month are filled only on the first request; on postbacks
            ' the dropdown items and dates come back from view state and posted values.
            BindProjectList()
            BindTime()
        End If


        Dim vldCurrent As IValidator
        ' Validators are run by hand; the first invalid one hides the print link and icon and
        ' leaves before any binding, so the grid stays unbound on that request.
        For Each vldCurrent In Validators
            vldCurrent.Validate()
            If Not vldCurrent.IsValid Then
                hlPrintReport.Visible = False
                PrinterIcon.Visible = False
                Exit Sub
            End If
        Next
        ' Reversed dates are swapped before binding.
        SwapReversedDates()

        ' Any state other than the time radio being checked, including neither being checked,
        ' binds the all-requests list.
        If radioButtonReportTypeTime.Checked() Then
            BindSummaryReport()

        Else
            BindAllRequests()
        End If

        hlPrintReport.Visible = Not ZalteRex.Reports.ReportsHelper.IsGridEmpty(gridReqs)
        PrinterIcon.Visible = hlPrintReport.Visible

        hlExport.Visible = hlPrintReport.Visible
        ' The export URL is the print URL plus "&export=html", so it depends on the bind method
        ' having already set hlPrintReport.NavigateUrl.
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
        ExportIcon.Visible = hlPrintReport.Visible

        labelReportTypeTitle.Visible = hlPrintReport.Visible

        ' This relies on the list holding at least the "All Projects" item that BindProjectList
        ' adds.
        labelFor.Text = listProject.SelectedItem.ToString

        labelFor.Visible = hlPrintReport.Visible

    End Sub

    Private Sub BindProjectList()

        ' Value 0 stands for all permitted projects and is tested for in BindAllRequests and
        ' ButtonRefresh_Click.
        listProject.Items.Add(New ListItem("All Projects", 0))

        ' Only projects the current user may see in a request report are offered.
        Dim projects As ProjectCollection = PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.RequestReport)
        For Each projcurrent As Project In projects
            listProject.Items.Add(New ListItem(projcurrent.Name, projcurrent.ID))
        Next
    End Sub

    Protected Sub BindTime()
        Dim fromTime, toTime As Date
        ' The range runs from the first of the current month; adding one month and subtracting a
        ' day gives its last day, for example the 29th for February in a leap year.
        fromTime = New Date(Now.Year, Now.Month, 1)

        toTime = fromTime.AddMonths(1).AddDays(-1)

        Me.fromDate.Date = fromTime

        Me.toDate.Date = toTime
    End Sub

    Private Sub BindAllRequests()

        Dim rdsBugs As New ZalteRex.Reports.RDS_ListOfAllRequests
        Dim trReqs As New ZalteRex.Reports.ReportTemplate(rdsBugs, gridReqs)
        trReqs.NeedFormating = True

        rdsBugs.ParamValue("dtFrom") = Date.Parse(fromDate.Date)
        rdsBugs.ParamValue("dtTo") = Date.Parse(toDate.Date)

        ' Converting to Double and comparing with 0 picks out the "All Projects" entry.
        If CType(listProject.SelectedValue, Double) = 0 Then
            ' For all projects the data source gets RepType 1, ProjID 0 and the array of permitted
            ' project IDs; a single project gets RepType 2, its ID, and 0 for projects.
            rdsBugs.ParamValue("RepType") = 1
            rdsBugs.ParamValue("UserID") = CurrentUser.UserID
            rdsBugs.ParamValue("ProjID") = 0
            rdsBugs.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.RequestReport))

            hlPrintReport.NavigateUrl = "ReqRepsPrint.aspx?" & "DFrom=" & Me.fromDate.Date & "&DTo=" & Me.toDate.Date & "&ProjName=" & Me.listProject.SelectedItem.Value + "&Type=2" & "&UserID=" & CurrentUser.UserID & "&ProjID=0&RepType=2"
            ' Event handlers are not kept between requests, so the styling handler is attached
            ' again on every bind.
            AddHandler gridReqs.PreRender, AddressOf ReqsGridStyle_AllReqs
            trReqs.Bind(True)
        Else
            rdsBugs.ParamValue("RepType") = 2
            rdsBugs.ParamValue("UserID") = CurrentUser.UserID
            rdsBugs.ParamValue("ProjID") = CInt(listProject.SelectedValue)
            rdsBugs.ParamValue("projects") = 0
            AddHandler gridReqs.PreRender, AddressOf ReqsGridStyle_AllReqs
            trReqs.Bind(True)
        End If
        ' Type=2 marks the all-requests report for the print page, and ProjID is 0 when all
        ' projects are selected.
        hlPrintReport.NavigateUrl = "ReqRepsPrint.aspx?" & "DFrom=" & Me.fromDate.Date & "&DTo=" & Me.toDate.Date & "&ProjName=" & Me.listProject.SelectedItem.Value + "&Type=2" & "&UserID=" & CurrentUser.UserID & "&ProjID=" & CInt(listProject.SelectedValue) & "&RepType=2"
        labelReportTypeTitle.Text = getLocalizedString("{TITLE_ALLREQUESTS}")

    End Sub

    Private Sub BindSummaryReport()

        Dim rdsBugsTime As New ZalteRex.Reports.RDS_ReqTimeSpent
        Dim TimeReportBugs As New ZalteRex.Reports.ReportTemplate(rdsBugsTime, gridReqs)

        ' Unlike the all-requests report, this one always receives both the permitted-project
        ' array and the selected ProjID.
        rdsBugsTime.ParamValue("QUserID") = CurrentUser.UserID
        rdsBugsTime.ParamValue("dtFrom") = Date.Parse(fromDate.Date)
        rdsBugsTime.ParamValue("dtTo") = Date.Parse(toDate.Date)
        rdsBugsTime.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(Me.CurrentUser, ReportTypeEnum.RequestReport))
        rdsBugsTime.ParamValue("ProjID") = listProject.SelectedValue

        ' Rows are grouped by ProjectID, with ProjectTitle as the group's label.
        TimeReportBugs.AddGroup("ProjectID", "ProjectTitle")
        AddHandler gridReqs.PreRender, AddressOf ReqsGridStyle
        ' DisplayTotalItem writes the "Total:" label and styles into the footer.
        AddHandler gridReqs.ItemDataBound, AddressOf DisplayTotalItem

        TimeReportBugs.Bind(True)

        ' Type=1 marks the summary for the print page; no ProjID or RepType is passed.
        hlPrintReport.NavigateUrl = "ReqRepsPrint.aspx?" & "DFrom=" & Me.fromDate.Date & "&DTo=" & Me.toDate.Date & "&ProjName=" & Me.listProject.SelectedItem.Value + "&Type=1" & "&UserID=" & CurrentUser.UserID

        labelReportTypeTitle.Text = getLocalizedString("{TITLE_REQUESTONTIME}")
    End Sub

    Private Sub SwapReversedDates()
        ' Only two non-empty dates are compared; the control text is swapped as strings, so each
        ' value keeps the form it was entered in.
        If fromDate.Date <> "" And toDate.Date <> "" Then
            If Date.Parse(fromDate.Date) > Date.Parse(toDate.Date) Then
                Dim dbufer As String = toDate.Date
                toDate.Date = fromDate.Date
                fromDate.Date = dbufer
            End If
        End If
    End Sub

    Protected Sub ButtonRefresh_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonRefresh.Click
        SwapReversedDates()
        If radioButtonReportTypeAllReqs.Checked Then

            ' A new filter can yield fewer pages than the old index, so paging restarts at 0 and
            ' is stored under "gridBugs.CurrentPageIndex".
            Me.gridReqs.CurrentPageIndex = 0
            PagePersistentObject("gridBugs.CurrentPageIndex") = Me.gridReqs.CurrentPageIndex

            PagePersistentObject("filtered") = True

            ' "All Projects" (value "0") is stored as Nothing rather than as a project value.
            If listProject.SelectedItem.Value <> "0" Then
                PagePersistentObject("projectList.Value") = listProject.SelectedItem.Value
            Else
                PagePersistentObject("projectList.Value") = Nothing
            End If

            ' An empty date leaves the previously stored value untouched.
            If fromDate.Date.Trim() <> "" Then
                PagePersistentObject("fromDate.Text") = Date.Parse(fromDate.Date)
            End If

            If toDate.Date.Trim() <> "" Then
                PagePersistentObject("toDate.Text") = Date.Parse(toDate.Date)
            End If

        Else

        End If

    End Sub
    Private Sub gridReqs_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridReqs.PageIndexChanged

        ' The new index is set and stored before rebinding so the grid shows the requested page.
        gridReqs.CurrentPageIndex = e.NewPageIndex
        PagePersistentObject("gridBugs.CurrentPageIndex") = e.NewPageIndex

        BindAllRequests()
    End Sub

    Private Sub ReqsGridStyle(ByVal sender As Object, ByVal e As EventArgs)
        ' With no rows nothing is styled; otherwise the last column gets the summary-total class
        ' and the one before it the total class.
        If gridReqs.Items.Count >= 1 Then
            gridReqs.Columns(gridReqs.Columns.Count - 1).ItemStyle.CssClass = "report-text-totalSummary"
            gridReqs.Columns(gridReqs.Columns.Count - 2).ItemStyle.CssClass = "report-text-total"
        End If

    End Sub
    Private Sub ReqsGridStyle_AllReqs(ByVal sender As Object, ByVal e As EventArgs)
        If gridReqs.Items.Count >= 1 Then
            ' The second-to-last column holds the status and gets the status style.
            gridReqs.Columns(gridReqs.Columns.Count - 2).ItemStyle.CssClass = "list-status-item"
        End If
    End Sub
    Private Sub DisplayTotalItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        ' Rows with one cell are skipped, because the footer writes to the last two column
        ' positions.
        If e.Item.Cells.Count > 1 Then
            If e.Item.ItemType = ListItemType.Footer Then
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).Text = "Total: "
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).CssClass = "report-text-footerTotal"
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 1).CssClass = "report-footer-total"
                ' The handler detaches itself after the footer, so the footer is written at most
                ' once per bind.
                RemoveHandler CType(sender, DataGrid).ItemDataBound, AddressOf DisplayTotalItem
            End If
        End If
    End Sub

End Class
