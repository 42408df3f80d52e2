' Builds a bug report in one grid for a date range and a project chosen from those the current
' user may report on. The report is either time spent per bug grouped by project, or a list of all
' bugs. On first load it fills the project list and defaults the range to the current month. On
' every load it runs the validators, swaps reversed dates and binds whichever report the radio
' buttons select; each bind sets the print URL, which the export link reuses. The refresh click
' and grid paging keep filter values and the page index in PagePersistentObject for the all-bugs
' report.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ZalteRex.Reports
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

Partial Class BugReps
    Inherits ZalteRex.Common.LocalizedPage

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Stored filter values are cleared only on a fresh visit, neither a postback nor a return
        ' to this page, so a return keeps the previous filter.
        If Not IsPostBack And Not IsGoingBack Then
            PagePersistentObject("filtered") = Nothing
            PagePersistentObject("fromDate.Text") = Nothing
            PagePersistentObject("toDate.Text") = Nothing
            PagePersistentObject("projectList.Value") = Nothing

        End If

        ' BindProjectList appends without clearing, so running it on a postback would add the
        ' entries a second time.
        If Not IsPostBack Then
            BindProjectList()
            BindTime()
        End If


        Dim validator As IValidator
        ' Validators are run here so that IsValid is already set when the loop below checks it, on
        ' first load as well as on postbacks.
        For Each validator In Validators
            validator.Validate()
        Next

        ' If any validator fails, the print and export icons are hidden and the method returns
        ' before any report is bound.
        For Each validator In Me.Validators
            If Not validator.IsValid Then
                hlPrintReport.Visible = False
                PrinterIcon.Visible = False
                Return
            End If
        Next
        ' Reversed dates are swapped before binding.
        SwapReversedDates()

        If radioButtonReportTypeTime.Checked Then
            BindSummaryReport()
        Else
            BindAllBugs()
        End If


        Me.radioButtonReportTypeTime.Attributes.Add("onclick", "ChangeType(0)")
        Me.radioButtonReportTypeAllBugs.Attributes.Add("onclick", "ChangeType(1)")
        ' Print and export show only when the grid has rows; the export URL is the print URL set
        ' during binding with "&export=html" added.
        hlPrintReport.Visible = Not ReportsHelper.IsGridEmpty(gridBugs)
        PrinterIcon.Visible = hlPrintReport.Visible

        hlExport.Visible = hlPrintReport.Visible
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
        ExportIcon.Visible = hlPrintReport.Visible

    End Sub

    Private Sub BindProjectList()

        ' The value 0 stands for all projects; BindAllBugs and ButtonRefresh_Click test for it.
        projectList.Items.Add(New ListItem("All Projects", 0))
        Dim projects As ProjectCollection = PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.BugReport)

        For Each prj As Project In projects
            projectList.Items.Add(New ListItem(prj.Name, prj.ID))
        Next

    End Sub

    Protected Sub BindTime()

        ' For any day of a month, the range runs from the 1st to the 1st of the next month minus
        ' one day, which is the 31st, 30th, 28th or 29th.
        Dim startDate As Date = New Date(Now.Year, Now.Month, 1)
        fromDate.Date = startDate
        toDate.Date = startDate.AddMonths(1).AddDays(-1)

    End Sub


    Protected Sub BindSummaryReport()

        Dim rds As New RDS_BugTimeSpent
        Dim rt As New ReportTemplate(rds, gridBugs)

        rds.ParamValue("QUserID") = CurrentUser.UserID

        ' Empty date fields reset both dates to the current month, because DateTime.Parse would
        ' throw on an empty string.
        If fromDate.Date.Trim = "" Or toDate.Date.Trim = "" Then
            BindTime()
        End If

        rds.ParamValue("dtFrom") = DateTime.Parse(fromDate.Date)
        rds.ParamValue("dtTo") = DateTime.Parse(toDate.Date)
        ' The query gets the IDs of every project the user may report on, plus the selected ID,
        ' which is 0 for all projects.
        rds.ParamValue("projects") = CType(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.BugReport)), Object())
        rds.ParamValue("ProjID") = CType(projectList.SelectedValue, Integer)

        rt.AddGroup(New String() {"ProjectID", "ProjectTitle"})
        ' These handlers are added on every summary bind; they style the last two columns and
        ' label the footer total.
        AddHandler gridBugs.PreRender, AddressOf FixBugsGridStyle
        AddHandler gridBugs.ItemDataBound, AddressOf DisplayTotalItem

        rt.Bind(True)

        ' Type=1 tells the print page to show the summary; ProjName carries the selected value,
        ' which is the project ID, not its name.
        hlPrintReport.NavigateUrl = "BugRepsPrint.aspx?DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&ProjName=" & projectList.SelectedItem.Value & "&Type=1&UserID=" & CurrentUser.UserID
        labelReportTypeTitle.Text = getLocalizedString("{TITLE_FIXBUGS}")
        labelReportTypeTitle.Visible = Not ReportsHelper.IsGridEmpty(gridBugs)

        labelFor.Text = projectList.SelectedItem.ToString()
        labelFor.Visible = labelReportTypeTitle.Visible

    End Sub

    Protected Sub BindAllBugs()

        Dim rds As New RDS_ListOfAllBugs
        Dim rt As New ReportTemplate(rds, gridBugs)
        rt.NeedFormating = True

        If fromDate.Date.Trim = "" Or toDate.Date.Trim = "" Then
            BindTime()
        End If

        rds.ParamValue("dtFrom") = DateTime.Parse(fromDate.Date)
        rds.ParamValue("dtTo") = DateTime.Parse(toDate.Date)

        ' The query is bound only when the grid has no data source yet; otherwise only the title
        ' labels below are updated.
        If gridBugs.DataSource Is Nothing Then
            AddHandler gridBugs.PreRender, AddressOf AllBugsGridStyle

            ' Selected value 0 gives RepType 1 with the full array of permitted project IDs; any
            ' other value gives RepType 2 with that single project and projects set to 0.
            If CType(projectList.SelectedValue, Double) = 0 Then

                rds.ParamValue("RepType") = 1
                rds.ParamValue("UserID") = CurrentUser.UserID
                rds.ParamValue("ProjID") = 0
                rds.ParamValue("projects") = CType(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.BugReport)), Object())
                hlPrintReport.NavigateUrl = "BugRepsPrint.aspx?DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&ProjName=" & projectList.SelectedItem.Value & "&Type=2&UserID=" & CurrentUser.UserID & "&ProjID=0&RepType=1"
                rt.Bind(True)

            Else

                rds.ParamValue("RepType") = 2
                rds.ParamValue("UserID") = CurrentUser.UserID
                rds.ParamValue("ProjID") = CType(projectList.SelectedValue, Integer)
                rds.ParamValue("projects") = 0
                hlPrintReport.NavigateUrl = "BugRepsPrint.aspx?DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&ProjName=" & projectList.SelectedItem.Value & "&Type=2&UserID=" & CurrentUser.UserID & "&ProjID=" & CType(projectList.SelectedValue, Integer) & "&RepType=2"
                rt.Bind(True)
            End If

        End If

        labelReportTypeTitle.Text = getLocalizedString("{TITLE_ALLBUGS}")
        labelReportTypeTitle.Visible = Not ReportsHelper.IsGridEmpty(gridBugs)
        labelFor.Text = projectList.SelectedItem.ToString()
        labelFor.Visible = labelReportTypeTitle.Visible

    End Sub

    Private Sub SwapReversedDates()
        Dim tmpStr As String
        ' Only the texts are swapped when both are filled, so a range from the 20th to the 5th
        ' becomes the 5th to the 20th.
        If fromDate.Date <> "" And toDate.Date <> "" Then
            If DateTime.Parse(fromDate.Date) > DateTime.Parse(toDate.Date) Then
                tmpStr = toDate.Date
                toDate.Date = fromDate.Date
                fromDate.Date = tmpStr
            End If
        End If
    End Sub

    Protected Sub ButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonRefresh.Click

        SwapReversedDates()

        ' Only the all-bugs report stores its filter. The page index is reset to 0 so that a new
        ' filter starts on the first page.
        If radioButtonReportTypeAllBugs.Checked Then
            gridBugs.CurrentPageIndex = 0
            PagePersistentObject("gridBugs.CurrentPageIndex") = gridBugs.CurrentPageIndex
            PagePersistentObject("filtered") = True
            ' "All Projects" is stored as Nothing, the same value a fresh visit sets.
            If projectList.SelectedItem.Value <> "0" Then
                PagePersistentObject("projectList.Value") = projectList.SelectedItem.Value
            Else
                PagePersistentObject("projectList.Value") = Nothing
            End If
            ' Dates are stored as parsed DateTime values, and only when their fields are filled.
            If fromDate.Date.Trim() <> "" Then PagePersistentObject("fromDate.Text") = DateTime.Parse(fromDate.Date)
            If toDate.Date.Trim() <> "" Then PagePersistentObject("toDate.Text") = DateTime.Parse(toDate.Date)

        End If

    End Sub

    ''' <summary>
    ''' The new index is stored so it survives between requests, then the all-bugs list is bound
    ''' again.
    ''' </summary>
    Private Sub gridBugs_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles gridBugs.PageIndexChanged
        gridBugs.CurrentPageIndex = e.NewPageIndex
        PagePersistentObject("gridBugs.CurrentPageIndex") = e.NewPageIndex
        BindAllBugs()
    End Sub

    ''' <summary>
    ''' Runs at PreRender once items exist; the last column gets the summary total style and the one
    ''' before it gets the total style.
    ''' </summary>
    Private Sub FixBugsGridStyle(ByVal sender As Object, ByVal e As EventArgs)
        If gridBugs.Items.Count >= 1 Then
            gridBugs.Columns(gridBugs.Columns.Count - 1).ItemStyle.CssClass = "report-text-totalSummary"
            gridBugs.Columns(gridBugs.Columns.Count - 2).ItemStyle.CssClass = "report-text-total"
        End If
    End Sub

    Private Sub AllBugsGridStyle(ByVal sender As Object, ByVal e As EventArgs)
        If gridBugs.Items.Count >= 1 Then
            gridBugs.Columns(gridBugs.Columns.Count - 2).ItemStyle.CssClass = "report-text-totalSummary"
        End If
    End Sub


    ''' <summary>
    ''' Runs for each bound row but acts only on the footer: it writes "Total: " into the
    ''' second-to-last cell, styles the last two cells, then removes itself. Rows with a single cell
    ''' are skipped.
    ''' </summary>
    Private Sub DisplayTotalItem(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        If e.Item.Cells.Count > 1 Then
            If e.Item.ItemType = ListItemType.Footer Then
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).Text = "Total: "
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).CssClass = "report-text-footerTotal"
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 1).CssClass = "report-footer-total"
                RemoveHandler CType(sender, DataGrid).ItemDataBound, AddressOf DisplayTotalItem
            End If
        End If

    End Sub

End Class
