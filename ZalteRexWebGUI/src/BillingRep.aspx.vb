' Renders billing reports for one project or for every project the current user may edit, over a
' date range that defaults to the current calendar month. The first request fills the project list
' and stores the edit-permitted projects in session, and postbacks read that collection back.
' Page_Load validates input, normalizes the dates and builds the print URL, then calls BindReports
' once per project. BindReports loads a BillingRepData control, picks a layout by billing type,
' hands the data binding to BillingListMaker and appends the control to spanData. tableNoData acts
' as a shared flag across these calls: it stays visible only if no project produced data, and that
' decides whether the print and export links appear.
Imports System
Imports System.Web.UI.WebControls
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.PermissionSystem


Public Class BillingRep
    Inherits ZalteRex.Common.LocalizedPage

    Protected WithEvents gridBilling As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tableNoData As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents labelFor As System.Web.UI.WebControls.Label
    Protected WithEvents labelReportTypeTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblSelectCust As System.Web.UI.WebControls.Label
    Protected WithEvents hlPrintReport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents hlExport As System.Web.UI.WebControls.HyperLink
    Protected WithEvents PrinterIcon As System.Web.UI.WebControls.Image
    Protected WithEvents ExportIcon As System.Web.UI.WebControls.Image
    Protected WithEvents buttonRefresh As SharedControls.MyImageButton
    Protected WithEvents fromDate As JSCalendar.JSCalendarControl
    Protected WithEvents toDate As JSCalendar.JSCalendarControl
    Protected WithEvents listProject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents radioButtonReportTypeTime As System.Web.UI.WebControls.RadioButton
    Protected WithEvents radioButtonReportTypeAllBilling As System.Web.UI.WebControls.RadioButton
    Protected WithEvents rblCustomers As System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents vsSumm As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents bUseTaxe As System.Web.UI.WebControls.CheckBox
    Protected WithEvents TaxRate As System.Web.UI.WebControls.TextBox
    Protected WithEvents TaxRateValidator As System.Web.UI.WebControls.RangeValidator
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cvTaxRate As System.Web.UI.WebControls.CompareValidator
    Protected WithEvents spanData As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents assigneeTable As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblPrevPrj As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' True when the all-billing radio button is checked. It picks the summary or detailed title
    ''' and grouping in BindReports and is passed to the print page as bSumm.
    ''' </summary>
    Private bSummary As Boolean
    Private formatter As ZalteRex.Common.BillingFormatter
    Private groupformater As ZalteRex.Common.GroupFormatter
    Private hider As ZalteRex.Common.CollumnHider
    ''' <summary>
    ''' Query string for BillRepPrint.aspx. Page_Load builds its base before binding, BindReports
    ''' may append customer parameters to it, and Page_Load then appends the tax parameters.
    ''' </summary>
    Private pUrl As String
    ''' <summary>
    ''' Projects the user can edit, filled by BindProjects on the first request and restored from
    ''' session on postbacks. It is iterated when the "All Projects" item (value 0) is selected.
    ''' </summary>
    Private _allowedProjects As ProjectCollection

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        'Put user code to initialize the page here
        tableNoData.EnableViewState = False
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '''''Demand billing_list_project permission
        Dim allowedProjects As ProjectCollection = ProjectService.Mapper.GetProjects(CurrentUser.UserOptions.ShowCompletedPjs)
        ' The right is checked against the whole project list, including completed projects when
        ' the user option asks for them, before any binding happens.
        If (Not PermissionService.DemandBillingListRight(CurrentUser, allowedProjects)) Then
            Response.Redirect("AccessDenied.aspx")
        End If

        radioButtonReportTypeAllBilling.Attributes.Add("onclick", "ChangeType(0)")
        radioButtonReportTypeTime.Attributes.Add("onclick", "ChangeType(1)")
        ' Only the first request builds the project list and default range. Postbacks keep the
        ' user's selections and take the filtered project set from session.
        If Not IsPostBack Then
            Me.BindProjects(allowedProjects)
            Me.BindRange()
        Else
            _allowedProjects = CType(Session("BillingReportsAllowedProjects"), ProjectCollection)
        End If

        Dim v As System.Web.UI.IValidator
        ' Every validator is run explicitly so that IsValid can be read during Load. If any fails,
        ' the print link is hidden, the no-data table is shown and no report is bound.
        For Each v In Validators
            v.Validate()
        Next

        For Each v In Validators
            If Not v.IsValid Then
                hlPrintReport.Visible = False
                PrinterIcon.Visible = False
                tableNoData.Visible = True
                Exit Sub
            End If
        Next

        hlPrintReport.Visible = False
        PrinterIcon.Visible = False
        tableNoData.Visible = False
        lblSelectCust.Visible = False
        rblCustomers.Visible = False
        If radioButtonReportTypeAllBilling.Checked Then
            bSummary = True
        Else
            bSummary = False
        End If

        ' A reversed range is swapped, so the later date becomes toDate. If either date is empty,
        ' both fall back to the current month.
        If fromDate.Date <> "" And toDate.Date <> "" Then
            If DateTime.Parse(fromDate.Date) > DateTime.Parse(toDate.Date) Then
                Dim tempdate As String = toDate.Date
                toDate.Date = fromDate.Date
                fromDate.Date = tempdate
            End If
        Else
            fromDate.Date = CStr(New DateTime(Now.Year, Now().Month, 1))
            ' The first of next month minus one day gives the last day of this month, whether the
            ' month has 28, 29, 30 or 31 days.
            toDate.Date = CStr(New DateTime(Now.Year, Now().Month, 1).AddMonths(1).AddDays(-1))
        End If

        ' Concatenating the Boolean writes bSumm as "True" or "False". The project value is "0"
        ' when all projects are selected.
        pUrl = "BillRepPrint.aspx?bSumm=" & bSummary & "&DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & "&ProjID=" & listProject.SelectedItem.Value
        ' Starts as "no data yet". Each BindReports call clears the flag and then ANDs it back, so
        ' it can remain visible only while every project bound so far reported nothing.
        tableNoData.Visible = True

        'Displaying
        If CDbl(listProject.SelectedValue) = 0 Then
            Dim prj As Project
            For Each prj In _allowedProjects
                BindReports(prj)
            Next
        Else
            ' A single project is loaded by ID from the mapper rather than looked up in
            ' _allowedProjects.
            BindReports(CType(ProjectService.Mapper.Find(listProject.SelectedItem.Value), Project))
        End If
        ' Tax parameters are appended after binding, so they follow any bUC/CID parameters that
        ' BindReports added.
        If bUseTaxe.Checked Then
            pUrl += "&bUTax=1&TRate=" & TaxRate.Text
        End If

        hlPrintReport.NavigateUrl = pUrl
        ' Print and export links appear only when at least one report had data. The export URL is
        ' the print URL plus export=html.
        hlPrintReport.Visible = Not tableNoData.Visible
        PrinterIcon.Visible = hlPrintReport.Visible
        hlExport.Visible = hlPrintReport.Visible
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
        ExportIcon.Visible = hlExport.Visible
    End Sub

    ''' <summary>
    ''' Starts at -1 on each request. IsValidCustomer sets it, and it is passed to the
    ''' customer-hourly binding and written to the URL as CID.
    ''' </summary>
    Dim CustomerID As Integer = -1

    Private Sub BindRange()

        ' Same current-month range as the fallback in Page_Load, used on the first request.
        fromDate.Date = CStr(New DateTime(Now.Year, Now().Month, 1))
        Dim dtfrom As DateTime = New DateTime(Now.Year, Now().Month, 1)
        toDate.Date = CStr(dtfrom.AddMonths(1).AddDays(-1))
    End Sub

    ''' <summary>
    ''' Adds an "All Projects" item with value "0", then adds only projects for which
    ''' DemandObjectRight returns Edit. Any other result drops the project. The same filtered set is
    ''' stored under the session key that Page_Load reads on postback.
    ''' </summary>
    Private Sub BindProjects(ByRef pjc As ProjectCollection)
        Dim p As Project
        listProject.Items.Clear()
        listProject.Items.Add(New ListItem("All Projects", "0"))
        _allowedProjects = New ProjectCollection

        For Each p In pjc
            Select Case PermissionService.DemandObjectRight( _
                CurrentUser, ObjectTypeEnum.Project, p)

                Case SecurityDemandObjectResultEnum.Edit
                    listProject.Items.Add( _
                        New ListItem(p.Name, p.ProjectID))
                    _allowedProjects.Add(p)
            End Select
        Next
        Session("BillingReportsAllowedProjects") = _allowedProjects
    End Sub

    ''' <summary>
    ''' Builds one project's report inside a freshly loaded BillingRepData control and appends it to
    ''' spanData, so several calls stack their reports in call order. The no-data flag is saved
    ''' first and combined again at the end.
    ''' </summary>
    Private Sub BindReports(ByVal prj As Project)
        Dim bDisplayed As Boolean = tableNoData.Visible
        Dim dtg As DataGrid
        Dim dtgHourly As DataGrid
        Dim dtgDetailed As DataGrid
        Dim labelProjectType As Label
        Dim labelTitle As Label
        Dim labelProjectName As Label
        Dim labelWithTax As Label

        tableNoData.Visible = False
        HideAllReps()

        'Modify the report data according to who is logged in
        '(evt. modifications in the "IsValidCustomer()" function)

        Dim part As BillingRepData = CType(LoadControl("BillingRepData.ascx"), BillingRepData)
        labelProjectType = part.ProjectTypeLabel
        labelTitle = part.TitleLabel
        labelProjectName = part.ProjectNameLabel
        labelWithTax = part.WIthTaxesLabel
        dtg = part.FixedGrid
        dtgHourly = part.HourlyGrid
        dtgDetailed = part.DetailedGrid
        ' The row and footer styling handlers are attached only when the session isPrint flag is
        ' not set.
        If Not Session("isPrint") Then
            AddHandler dtg.PreRender, AddressOf Grid_PreRender
            AddHandler dtgHourly.PreRender, AddressOf Grid_PreRender
            AddHandler dtgDetailed.PreRender, AddressOf Grid_PreRender
            AddHandler dtgHourly.ItemDataBound, AddressOf DisplayTotalItem
            AddHandler dtgDetailed.ItemDataBound, AddressOf DisplayTotalItem
            AddHandler dtg.ItemDataBound, AddressOf DisplayTotalItem
        End If

        If bSummary Then
            labelTitle.Text = "Summary Billing Report for "
        Else
            labelTitle.Text = "Detailed Billing Report for "
        End If

        ' Column 1 is shown again and the default detailed-grid widths of 10/25/45 percent are
        ' applied. The TaskRate branch below overrides them.
        formatter = New ZalteRex.Common.BillingFormatter(False)
        dtgDetailed.Columns(1).Visible = True
        dtgDetailed.Columns(0).HeaderStyle.Width = Unit.Percentage(10)
        dtgDetailed.Columns(0).HeaderStyle.Width = Unit.Percentage(10)
        dtgDetailed.Columns(1).HeaderStyle.Width = Unit.Percentage(25)
        dtgDetailed.Columns(2).HeaderStyle.Width = Unit.Percentage(45)

        Select Case prj.BillingType
            Case Project.BillingTypeEnum.ProjectFixedCost
                labelProjectType.Text = " (Fixed Rate)"
                labelTitle.Visible = True
                BillingListMaker.BindFixedReport(prj, bUseTaxe.Checked, TaxRate.Text, dtg, formatter)
            Case Project.BillingTypeEnum.CustomerHourly
                labelProjectType.Text = "(Customer Hourly)"
                If Not bSummary Then
                    ' Customer-hourly grouping uses columns 0 and 1 and adds a CollumnHider on
                    ' column 2. The other hourly types group on columns 0, 1 and 2.
                    groupformater = New ZalteRex.Common.GroupFormatter(dtgDetailed, New Integer() {0, 1})
                    hider = New ZalteRex.Common.CollumnHider(dtgDetailed, 2)
                End If

                ' A customer-hourly report needs exactly one chosen customer. Without one, nothing
                ' is bound and this project is flagged as having no data. With one, the customer
                ' ID is added to the print URL.
                If IsValidCustomer(prj) Then
                    BillingListMaker.BindProjectHourlyReport(prj, fromDate.Date, toDate.Date, bSummary, bUseTaxe.Checked, TaxRate.Text, _
                        dtgHourly, dtgDetailed, formatter, labelTitle, tableNoData, CustomerID)
                    pUrl += "&bUC=1&CID=" & CustomerID
                Else
                    tableNoData.Visible = True
                End If
            Case Project.BillingTypeEnum.ProjectHourly
                labelProjectType.Text = "(Project Hourly)"
                If Not bSummary Then
                    groupformater = New ZalteRex.Common.GroupFormatter(dtgDetailed, New Integer() {0, 1, 2})
                End If
                BillingListMaker.BindProjectHourlyReport(prj, fromDate.Date, toDate.Date, bSummary, bUseTaxe.Checked, TaxRate.Text, _
                                       dtgHourly, dtgDetailed, formatter, labelTitle, tableNoData, -1)

            Case Project.BillingTypeEnum.ResourceHourly
                labelProjectType.Text = " (Resource Hourly)"
                If Not bSummary Then
                    groupformater = New ZalteRex.Common.GroupFormatter(dtgDetailed, New Integer() {0, 1, 2})
                End If
                BillingListMaker.BindProjectHourlyReport(prj, fromDate.Date, toDate.Date, bSummary, bUseTaxe.Checked, TaxRate.Text, _
                                        dtgHourly, dtgDetailed, formatter, labelTitle, tableNoData, -1)
            Case Project.BillingTypeEnum.TaskRate
                labelProjectType.Text = "(Task Rate)"
                ' Hiding column 1 moves its 25 percent to columns 0 and 2. The new 20 + 60 keeps
                ' the same 80 percent total as 10 + 25 + 45.
                dtgDetailed.Columns(1).Visible = False
                dtgDetailed.Columns(0).HeaderStyle.Width = Unit.Percentage(20)
                dtgDetailed.Columns(2).HeaderStyle.Width = Unit.Percentage(60)
                BillingListMaker.BindProjectHourlyReport(prj, fromDate.Date, toDate.Date, bSummary, bUseTaxe.Checked, TaxRate.Text, _
                                        dtgHourly, dtgDetailed, formatter, labelTitle, tableNoData, -1)
        End Select
        labelProjectName.Text = prj.Name
        ' The name and type labels follow the title label, whose visibility is handed to
        ' BindProjectHourlyReport and may be changed there.
        labelProjectName.Visible = labelTitle.Visible
        labelProjectType.Visible = labelTitle.Visible
        labelWithTax.Visible = (labelTitle.Visible And bUseTaxe.Checked)
        FindControl("spanData").Controls.Add(part)
        ' Example: the flag enters visible (nothing shown yet). If this project has data, the call
        ' leaves it hidden. A later project with no data then gives False And True, so the flag
        ' stays hidden.
        tableNoData.Visible = bDisplayed And tableNoData.Visible
    End Sub

    'lblPrevPrj keeps the selected project before the lastest selection
    Private Function IsValidCustomer(ByVal prj As Project) As Boolean
        ' Returns True only when a single customer is settled. The project ID stored in lblPrevPrj
        ' on the previous request decides whether the customer list already in rblCustomers can be
        ' reused or must be rebuilt from the project's members.
        Dim prevPrj As Integer
        If lblPrevPrj.Text = "" Then prevPrj = -1 _
            Else prevPrj = Convert.ToInt32(lblPrevPrj.Text)

        ' Stored before branching so that the next postback compares against this project.
        lblPrevPrj.Text = prj.ProjectID
        If prj.ProjectID = prevPrj Then
            'Fill listbox with customers if there is more than one user with Customer role
            If (rblCustomers.Items.Count > 1) Then
                rblCustomers.Visible = True
                lblSelectCust.Visible = True
                ' When several customers exist and the project is unchanged, the user's selection
                ' from the visible list decides whose rates are reported.
                CustomerID = Convert.ToInt32(rblCustomers.SelectedValue)
                Return True


            ElseIf (rblCustomers.Items.Count = 1) Then
                CustomerID = Convert.ToInt32(rblCustomers.SelectedValue)
                Return True
            Else
                Return False
            End If
        Else

            Dim u As User
            rblCustomers.Items.Clear()
            'get all members of the selected project
            'membres= collection of users
            Dim membres As ZalteRex.BusinessLogic.Entities.UserCollection = prj.Members

            'arrCustomers is an IEnumerable array
            'these arrCustomers are selected from membres array and have CustomerRole
            Dim arrCustomers As New ArrayList

            'fill arrCustomers with membres that have Customer role
            For Each u In membres
                If u.RoleID = 4 Then arrCustomers.Add(u)
            Next

            'Fill listbox with customers if there is more than one Customer role
            If arrCustomers.Count > 1 Then
                For Each u In arrCustomers
                    ' The item text is the display name followed by the hourly rate in "( $rate )"
                    ' form, and the item value is the UserID.
                    rblCustomers.Items.Add(New ListItem(u.DisplayName & "( $" & u.HourlyRate & " )", u.UserID))
                Next
                rblCustomers.SelectedIndex = 0

                rblCustomers.Visible = True
                lblSelectCust.Visible = True

                ' The first customer is preselected, but the function still returns False. No
                ' report is bound until a postback on the same project reads the selection.
                Return False

                'One customer
            ElseIf arrCustomers.Count = 1 Then

                ' A lone customer is listed but kept hidden, so a later postback on the same
                ' project takes the single-item branch and uses it again.
                rblCustomers.Items.Add(New ListItem(arrCustomers(0).DisplayName & "( $" & arrCustomers(0).HourlyRate & " )", arrCustomers(0).UserID))
                rblCustomers.SelectedIndex = 0
                rblCustomers.Visible = False
                lblSelectCust.Visible = False

                CustomerID = arrCustomers(0).UserID
                Return True

                'no customers
            Else
                Return False
            End If
        End If
    End Function

    Private Sub HideAllReps()
        tableNoData.Visible = False
    End Sub

    ''' <summary>
    ''' Runs only for grids with more than one item. Item and alternating rows with more than one
    ''' cell get the list CSS on every cell, then the last two cells get the total styles. The
    ''' handler removes itself after the first run.
    ''' </summary>
    Protected Sub Grid_PreRender(ByVal sender As Object, ByVal e As EventArgs)
        If CType(sender, DataGrid).Items.Count > 1 Then
            Dim dgr As DataGridItem
            For Each dgr In CType(sender, DataGrid).Items
                If dgr.Cells.Count > 1 And _
                (dgr.ItemType = ListItemType.AlternatingItem _
                Or dgr.ItemType = ListItemType.Item) Then
                    If dgr.ItemType = ListItemType.AlternatingItem Then
                        Dim i As Integer
                        For i = 0 To dgr.Cells.Count - 1
                            dgr.Cells(i).CssClass = "list-alt-item"
                        Next
                    ElseIf dgr.ItemType = ListItemType.Item Then
                        Dim i As Integer
                        For i = 0 To dgr.Cells.Count - 1
                            dgr.Cells(i).CssClass = "list-item"
                        Next
                    End If
                    'set currency column css
                    dgr.Cells.Item(dgr.Cells.Count - 2).CssClass = "report-text-total"
                    dgr.Cells.Item(dgr.Cells.Count - 1).CssClass = "report-text-totalSummary"
                End If
            Next
            RemoveHandler CType(sender, DataGrid).PreRender, AddressOf Grid_PreRender
        End If
    End Sub

    ''' <summary>
    ''' On a footer row with more than one cell, styles all cells as footer, writes "Total:" into
    ''' the second-to-last column and styles the last as the total. Indexes come from Columns.Count,
    ''' so with 4 columns the label goes in cell 2 and the total in cell 3.
    ''' </summary>
    Public Shared Sub DisplayTotalItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        If e.Item.Cells.Count > 1 Then
            If e.Item.ItemType = ListItemType.Footer Then
                Dim i As Integer
                For i = 0 To e.Item.Cells.Count - 1
                    e.Item.Cells(i).CssClass = "report-footer"
                Next
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).Text = "Total:&nbsp;"
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 2).CssClass = "report-text-footerTotal"
                e.Item.Cells(CType(sender, DataGrid).Columns.Count - 1).CssClass = "report-footer-total"
                ' Removing the handler after the footer has been styled stops it from running
                ' again for this grid.
                RemoveHandler CType(sender, DataGrid).ItemDataBound, AddressOf DisplayTotalItem
            End If
        End If
    End Sub

End Class
