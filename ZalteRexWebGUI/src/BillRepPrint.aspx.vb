' Builds a printable billing report page for a single project, or for every project in the
' session's allowed list, after checking the user's billing-list permission. Page_Load reads the
' query string into the filter fields, then calls BindReports once per project. Each BindReports
' call loads a BillingRepDataPrint control, passes its grids to BillingListMaker for binding, adds
' the control to spanData and appends its three grids to _grids. Handlers attached to the grids
' restyle item rows and footer totals during binding and rendering. When export=html, the
' collected grids and a title taken from the first bound project are passed to the Excel export
' helper.
Imports System.Web.Mail
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.BusinessLogic.Entities

Public Class BillRepPrint
    Inherits ZalteRex.Common.NavigatedPage

    Private _curproj As Project 'current project
    Private bSummary As Boolean 'use summary format
    Private formatter As ZalteRex.Common.BillingFormatter
    Private groupformater As ZalteRex.Common.GroupFormatter
    Private hider As ZalteRex.Common.CollumnHider

    'date filtering
    Private FromDate As String
    Private ToDate As String
    'tax options
    Private bUseTaxe As Boolean
    Private TaxRate As String

    'use customer filtering
    Private bUseCust As Boolean
    Private CustID As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Set before any work and cleared in the Finally block, so the flag is reset even when
        ' Response.Redirect ends the request by throwing.
        Session("isPrint") = True
        Try

        Dim prjID As Integer
        Dim p As Project 'current
        Dim l As ProjectCollection
        ' A missing ProjID converts to 0 and so selects the all-projects branch.
        prjID = CInt(Convert.ToInt64(Request("ProjID")))
        If prjID = 0 Then
            'all projects
            If (Not PermissionSystem.PermissionService.DemandBillingListRight(CurrentUser, CType(Session("BillingReportsAllowedProjects"), ProjectCollection))) Then
                Response.Redirect("AccessDenied.aspx")
            End If
        Else
            'single project
            p = ProjectService.Mapper.Find(prjID)
            ' The single project is wrapped in a one-item collection so the same permission check
            ' can be used for both branches.
            l = New ProjectCollection
            l.Insert(0, p)
            If (Not PermissionSystem.PermissionService.DemandBillingListRight(CurrentUser, l)) Then
                Response.Redirect("AccessDenied.aspx")
            End If
        End If

        If CType(Request("bSumm"), Boolean) Then
            bSummary = True
        Else
            bSummary = False
        End If

        ' Only the exact value "1" turns taxes on; otherwise the rate is forced to "0" so binding
        ' always receives a rate string.
        If Request("bUTax") = "1" Then
            bUseTaxe = True
            TaxRate = Request("TRate")
        Else
            bUseTaxe = False
            TaxRate = "0"
        End If

        FromDate = Request("DFrom")
        ToDate = Request("DTo")

        ' CustID is read only when bUC equals 1; otherwise it keeps its default 0. CID goes
        ' through Decimal so a value such as "12.0" still yields 12.
        If CType(Request("bUC"), Double) = 1 Then
            bUseCust = True
            CustID = Convert.ToInt32(Convert.ToDecimal(Request("CID")))
        End If

        'bind the report for the selected filters
        If prjID = 0 Then
            Dim pr As Project
            ' Without the session collection nothing is bound and no report control is added.
            If Not Session("BillingReportsAllowedProjects") Is Nothing Then
                For Each pr In Session("BillingReportsAllowedProjects")
                    BindReports(pr)
                Next
            End If
        Else
            BindReports(p)
        End If

        ' Export runs after every BindReports call, so _grids and _title already hold every bound
        ' project's data.
        If (Request("export") = "html") Then
            ZalteRex.Common.Tools.ClientOpenDataGridsInExcel(Response, "BillingReport", _title, _grids)
        End If

        Finally
        Session("isPrint") = False
        End Try
    End Sub

    ''' <summary>
    ''' Binds one project: loads a fresh report control, attaches styling and total handlers to its
    ''' three grids, sets titles and column widths, lets BillingListMaker fill the grids that fit
    ''' the project's billing type, then adds the control to spanData and records its grids for
    ''' export.
    ''' </summary>
    Private Sub BindReports(ByVal prj As Project)
        Dim rpt As BillingRepDataPrint
        rpt = LoadControl("BillingRepDataPrint.ascx")
        Dim detailedGrid As System.Web.UI.WebControls.DataGrid
        Dim summFixedGrid As System.Web.UI.WebControls.DataGrid
        Dim summOtherGrid As System.Web.UI.WebControls.DataGrid

        'Obtain references to the dom elments
        Dim lbPrjType As System.Web.UI.WebControls.Label = rpt.ProjectTypeLabel
        Dim lbTitle As System.Web.UI.WebControls.Label = rpt.TitleLabel
        Dim lbPrjName As System.Web.UI.WebControls.Label = rpt.ProjectNameLabel
        Dim lbTitle2 As System.Web.UI.WebControls.Label = rpt.WIthTaxesLabel

        summFixedGrid = rpt.FixedGrid
        summOtherGrid = rpt.HourlyGrid
        detailedGrid = rpt.DetailedGrid

        AddHandler summFixedGrid.PreRender, AddressOf Me.Grid_PreRender 'set the style for the report
        AddHandler summOtherGrid.PreRender, AddressOf Me.Grid_PreRender
        AddHandler detailedGrid.PreRender, AddressOf Me.Grid_PreRender

        'add handler to format the totals
        AddHandler summOtherGrid.ItemDataBound, AddressOf BillRepPrint.DisplayTotalItem
        AddHandler detailedGrid.ItemDataBound, AddressOf BillRepPrint.DisplayTotalItem
        AddHandler summFixedGrid.ItemDataBound, AddressOf BillRepPrint.DisplayTotalItem
        Dim nohourscolName As String = ""

        If bSummary Then
            lbTitle.Text = "Summary Billing Report for "
        Else
            lbTitle.Text = "Detailed Billing Report for "
        End If
        ' A new formatter is created for each project, replacing the field's previous value.
        formatter = New ZalteRex.Common.BillingFormatter(True)
        ' Default detailed layout: column 1 shown, with widths of 10, 25 and 45 percent.
        detailedGrid.Columns(1).Visible = True
        detailedGrid.Columns(0).HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(10)
        detailedGrid.Columns(1).HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(25)
        detailedGrid.Columns(2).HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(45)
        Select Case prj.BillingType
            Case Project.BillingTypeEnum.ProjectFixedCost
                lbPrjType.Text = "(Fixed Rate)"
                lbTitle.Visible = True
                BillingListMaker.BindFixedReport(prj, bUseTaxe, TaxRate, summFixedGrid, formatter)
            Case Project.BillingTypeEnum.CustomerHourly
                lbPrjType.Text = "(Customer Hourly)"
                If Not bSummary Then
                    ' Group formatting is created only for detailed output; customer hourly groups
                    ' on columns 0 and 1 and also hands column 2 to CollumnHider.
                    groupformater = New ZalteRex.Common.GroupFormatter(detailedGrid, 0, 1)
                    hider = New ZalteRex.Common.CollumnHider(detailedGrid, 2)
                End If
                nohourscolName &= "&bUC=1&CID=" & CustID
                ' Only this case passes CustID; the other hourly types pass -1.
                BillingListMaker.BindProjectHourlyReport(prj, FromDate, ToDate, bSummary, bUseTaxe, _
                TaxRate, summOtherGrid, detailedGrid, formatter, lbTitle, lblNoData, CustID)
            Case Project.BillingTypeEnum.ProjectHourly
                lbPrjType.Text = "(Project Hourly)"
                If Not bSummary Then
                    groupformater = New ZalteRex.Common.GroupFormatter(detailedGrid, 0, 1, 2)
                End If
                BillingListMaker.BindProjectHourlyReport(prj, FromDate, ToDate, bSummary, bUseTaxe, _
                TaxRate, summOtherGrid, detailedGrid, formatter, lbTitle, lblNoData, -1)
            Case Project.BillingTypeEnum.ResourceHourly
                lbPrjType.Text = " (Resource Hourly)"
                If Not bSummary Then
                    groupformater = New ZalteRex.Common.GroupFormatter(detailedGrid, 0, 1, 2)
                End If
                BillingListMaker.BindProjectHourlyReport(prj, FromDate, ToDate, bSummary, bUseTaxe, _
                TaxRate, summOtherGrid, detailedGrid, formatter, lbTitle, lblNoData, -1)
            Case Project.BillingTypeEnum.TaskRate
                lbPrjType.Text = " (Task Rate)"
                ' Task rate hides column 1 and widens the others to 20 and 60 percent, keeping the
                ' same 80 percent total as 10 + 25 + 45.
                detailedGrid.Columns(1).Visible = False
                detailedGrid.Columns(0).HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(20)
                detailedGrid.Columns(2).HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(60)
                BillingListMaker.BindProjectHourlyReport(prj, FromDate, ToDate, bSummary, bUseTaxe, _
                TaxRate, summOtherGrid, detailedGrid, formatter, lbTitle, lblNoData, -1)
        End Select

        lbPrjName.Text = prj.Name
        ' Name and type labels follow the title's visibility as left after binding; the taxes
        ' label needs both a visible title and taxes turned on.
        lbPrjName.Visible = lbTitle.Visible
        lbPrjType.Visible = lbTitle.Visible
        lbTitle2.Visible = lbTitle.Visible And bUseTaxe

        Me.FindControl("spanData").Controls.Add(rpt)

        'build a grid array holding all the grids
        ReDim Preserve _grids(UBound(_grids) + 3)
        _grids(UBound(_grids) - 2) = rpt.HourlyGrid
        _grids(UBound(_grids) - 1) = rpt.FixedGrid
        _grids(UBound(_grids) - 0) = rpt.DetailedGrid

        'build the head title for the datagrids
        If (_title Is Nothing) Then
            _title = lbTitle.Text & " " & lbPrjName.Text & " " & lbPrjType.Text & IIf(lbTitle2.Visible, " " & lbTitle2.Text, "")
        End If
    End Sub

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so UBound returns -1 on the first ReDim.
    ''' </summary>
    Private _grids() As System.Web.UI.WebControls.DataGrid = New System.Web.UI.WebControls.DataGrid() {}
    Private _title As String

    Protected WithEvents spanData As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblNoData As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblSummary As Global.System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Gives every cell of normal and alternating rows a print CSS class. Grids with one item or
    ''' fewer are left unstyled and keep the handler, and rows with only one cell are skipped.
    ''' </summary>
    Protected Sub Grid_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs)

        If CType(sender, System.Web.UI.WebControls.DataGrid).Items.Count > 1 Then
            'set necesary styles here
            Dim ditem As System.Web.UI.WebControls.DataGridItem
            For Each ditem In CType(sender, System.Web.UI.WebControls.DataGrid).Items
                If ditem.Cells.Count > 1 And (ditem.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Or ditem.ItemType = System.Web.UI.WebControls.ListItemType.Item) Then
                    If ditem.ItemType = System.Web.UI.WebControls.ListItemType.AlternatingItem Then
                        Dim i As Integer
                        For i = 0 To ditem.Cells.Count - 1
                            CType(ditem.Cells(i), System.Web.UI.WebControls.WebControl).CssClass = "report-print-altitem"
                        Next
                    ElseIf ditem.ItemType = System.Web.UI.WebControls.ListItemType.Item Then
                        Dim i As Integer
                        For i = 0 To ditem.Cells.Count - 1
                            CType(ditem.Cells(i), System.Web.UI.WebControls.WebControl).CssClass = "report-print-item"
                        Next
                    End If
                End If
            Next

            'remove the handler
            RemoveHandler CType(sender, System.Web.UI.WebControls.DataGrid).PreRender, AddressOf Grid_PreRender
        End If
    End Sub

    ''' <summary>
    ''' For the footer row, sets the grid's footer class, writes "Total: " into the second-to-last
    ''' column's cell and marks the last cell as totals. With 5 columns, cell 3 gets the label and
    ''' cell 4 the totals class. The handler then detaches from that grid.
    ''' </summary>
    Public Shared Sub DisplayTotalItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        ' Single-cell rows are ignored.
        If e.Item.Cells.Count > 1 Then
            If e.Item.ItemType = System.Web.UI.WebControls.ListItemType.Footer Then
                CType(sender, System.Web.UI.WebControls.DataGrid).FooterStyle.CssClass = "report-print-footer"
                e.Item.Cells(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 2).Text = "Total: "
                CType(e.Item.Cells(CType(sender, System.Web.UI.WebControls.DataGrid).Columns.Count - 1), System.Web.UI.WebControls.WebControl).CssClass = "report-print-totals"
                RemoveHandler CType(sender, System.Web.UI.WebControls.DataGrid).ItemDataBound, AddressOf DisplayTotalItem
            End If
        End If
    End Sub
End Class
