' Builds a monthly summary page with four grids that total the same period by person, by project,
' by category and by customer. On every request BindReport fills the month and year lists on the
' first visit only, then binds each grid through a ReportTemplate. Every grid gets the same first
' and last day of the chosen month and the project IDs the current user may report on. When all
' four grids are empty, the grids, their titles and the print and export links are hidden and
' noDataTable is shown in their place. GetStDate reads the dropdowns, so the lists must be filled
' before any grid is bound.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System
Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.PermissionSystem.Core
Imports ZalteRex.PermissionSystem.Service
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Web.Common
Imports ZalteRex.Common
Imports ZalteRex.Reports

Public Class Reports
  Inherits ZalteRex.Common.DataListPage

#Region " Web Form Designer Generated Code "

  'This call is required by the Web Form Designer.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  'NOTE: The following placeholder declaration is required by the Web Form Designer.
  Private designerPlaceholderDeclaration As System.Object

#End Region

#Region "Controls"

  Protected WithEvents Month As DropDownList
  Protected WithEvents ddlYear As DropDownList
  Protected WithEvents noDataTable As HtmlTable

  Protected WithEvents summaryPersonGrid As DataGrid
  Protected WithEvents summaryProjectGrid As DataGrid
  Protected WithEvents hlPrintReport As HyperLink
  Protected WithEvents labelCategoryGridTitle As Label
  Protected WithEvents summaryCategoryGrid As DataGrid
  Protected WithEvents labelPersonGridTitle As Label
  Protected WithEvents hlExport As HyperLink
  Protected WithEvents labelProjectGridTitle As Label
  Protected WithEvents PrinterIcon As Image
  Protected WithEvents summaryCustomerGrid As DataGrid
  Protected WithEvents ExportIcon As Image
  Protected WithEvents labelCustomerGridTitle As Label

#End Region

#Region "Page events"

  Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
    InitializeComponent()

    ' Its visibility is set again in BindReport on every request, so it does not need to be
    ' carried between requests.
    noDataTable.EnableViewState = False
  End Sub

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    BindReport()
    ' This runs after BindReport, so the dropdowns already hold a month and a year. The dates are
    ' turned into text by the default Date-to-string conversion, so their format follows the
    ' current culture.
    hlPrintReport.NavigateUrl = "ReportsPrint.aspx?stdate=" & GetStDate() & "&endate=" & GetEnDate()
    ' The export link is the print link with one extra query parameter.
    hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
  End Sub

#End Region

#Region "Private method"

  Private Sub BindReport()
    ' On a postback the lists keep their items and the user's selection, so filling them again
    ' would add duplicate entries.
    If Not IsPostBack Then BindMonthValues()

    BindResourceRep()
    BindProjectRep()
    BindCategoryRep()
    BindCustomerRep()


    ' The "no data" state holds only when every one of the four grids is empty. If any grid has
    ' rows, all four sections stay visible.
    Dim isNoData As Boolean = ReportsHelper.IsGridEmpty(Me.summaryPersonGrid) And ReportsHelper.IsGridEmpty(Me.summaryProjectGrid) _
                              And ReportsHelper.IsGridEmpty(Me.summaryCategoryGrid) And ReportsHelper.IsGridEmpty(Me.summaryCustomerGrid)

    Me.summaryPersonGrid.Visible = Not isNoData
    Me.labelPersonGridTitle.Visible = Not isNoData
    Me.summaryProjectGrid.Visible = Not isNoData
    Me.labelProjectGridTitle.Visible = Not isNoData

    Me.summaryCategoryGrid.Visible = Not isNoData
    Me.labelCategoryGridTitle.Visible = Not isNoData
    Me.summaryCustomerGrid.Visible = Not isNoData
    Me.labelCustomerGridTitle.Visible = Not isNoData
    Me.hlPrintReport.Visible = Not isNoData
    ' The icons and the export link follow the print link, so all of them appear or disappear
    ' together.
    Me.PrinterIcon.Visible = Me.hlPrintReport.Visible
    Me.hlExport.Visible = Me.hlPrintReport.Visible
    Me.ExportIcon.Visible = Me.hlExport.Visible

    noDataTable.Visible = isNoData

  End Sub

  Private Sub BindMonthValues()
    ' A new DateTimeFormatInfo uses invariant culture data, so the month names do not change with
    ' the user's culture.
    Dim monthNames As New System.Globalization.DateTimeFormatInfo
    Dim y As Integer
    'fill months and year
    With Me.Month.Items
      .Add(New ListItem(monthNames.GetMonthName(1), "1"))
      .Add(New ListItem(monthNames.GetMonthName(2), "2"))
      .Add(New ListItem(monthNames.GetMonthName(3), "3"))
      .Add(New ListItem(monthNames.GetMonthName(4), "4"))
      .Add(New ListItem(monthNames.GetMonthName(5), "5"))
      .Add(New ListItem(monthNames.GetMonthName(6), "6"))
      .Add(New ListItem(monthNames.GetMonthName(7), "7"))
      .Add(New ListItem(monthNames.GetMonthName(8), "8"))
      .Add(New ListItem(monthNames.GetMonthName(9), "9"))
      .Add(New ListItem(monthNames.GetMonthName(10), "10"))
      .Add(New ListItem(monthNames.GetMonthName(11), "11"))
      .Add(New ListItem(monthNames.GetMonthName(12), "12"))
    End With

    With Me.Month.Items
      ' The current month number is turned into text, for example 7 becomes "7", and matches the
      ' values added above.
      .FindByValue(System.DateTime.Now.Month).Selected = True
    End With

    ' The range runs from 2003 through the later of 2015 and the current year, so the current year
    ' is always listed. For example, in 2024 it gives 2003 to 2024.
    For y = 2003 To Math.Max(2015, System.DateTime.Now.Year)
      Me.ddlYear.Items.Add(y.ToString)

    Next

    With Me.ddlYear
      ' This works only because the loop above always adds the current year.
      .SelectedValue = System.DateTime.Now.Year
    End With
  End Sub

  Private Function GetStDate() As System.DateTime
    ' The start date is day 1 of the selected month and year, with the time at midnight.
    Dim stDate As New Date(CType(Me.ddlYear.SelectedValue, Integer), CType(Me.Month.SelectedValue, Integer), 1)
    Return stDate
  End Function

  Private Function GetEnDate() As System.DateTime
    ' Add one month to the start, then step back one day. For example, February 2024 gives
    ' 2024-03-01 minus one day, which is 2024-02-29.
    Dim endDate As System.DateTime = GetStDate.AddMonths(1)
    Return endDate.AddDays(-1)
  End Function

  Private Sub BindResourceRep()
    Dim dsResources As New RDS_Summary
    Dim rptResources As New ReportTemplate(dsResources, Me.summaryPersonGrid)
    ' Rows of the person grid are grouped on the UserDisplayName column.
    rptResources.AddGroup("UserDisplayName")

    dsResources.ParamValue("stdate") = GetStDate()
    dsResources.ParamValue("endate") = GetEnDate()
    ' Only projects that the permission service returns for the summary report type are passed.
    ' Each Bind method makes this same lookup on its own.
    dsResources.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.SummaryReport))

    rptResources.Bind(True)

  End Sub

  Private Sub BindProjectRep()
    Dim dsProjects As New RDS_SummaryProjects
    Dim rptProject As New ReportTemplate(dsProjects, Me.summaryProjectGrid)

    dsProjects.ParamValue("stdate") = GetStDate()
    dsProjects.ParamValue("endate") = GetEnDate()
    dsProjects.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.SummaryReport))

    ' The project grid has no grouping. Instead its rows are styled by DisplayProjectItem.
    AddHandler rptProject.GridItemDataBound, AddressOf DisplayProjectItem

    rptProject.Bind(True)
  End Sub

  Private Sub BindCategoryRep()
    Dim dsCategories As New RDS_SummaryCategory
    Dim rptCategories As New ReportTemplate(dsCategories, Me.summaryCategoryGrid)
    rptCategories.AddGroup("Category")

    dsCategories.ParamValue("stdate") = GetStDate()
    dsCategories.ParamValue("endate") = GetEnDate()
    dsCategories.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.SummaryReport))

    rptCategories.Bind(True)
  End Sub

  Private Sub BindCustomerRep()
    Dim dsCustomers As New RDS_SummaryCustomer
    Dim rptCustomer As New ReportTemplate(dsCustomers, Me.summaryCustomerGrid)
    rptCustomer.AddGroup("Customer")

    dsCustomers.ParamValue("stdate") = GetStDate()
    dsCustomers.ParamValue("endate") = GetEnDate()
    dsCustomers.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.SummaryReport))

    rptCustomer.Bind(True)
  End Sub

  ''' <summary>
  ''' This runs at PreRender, after binding, and marks the last column as the summary total and the
  ''' second-last column as a total. An empty grid is left unstyled.
  ''' </summary>
  Private Sub PersonGridStyle(ByVal sender As Object, ByVal e As System.EventArgs) Handles summaryPersonGrid.PreRender
    If summaryPersonGrid.Items.Count >= 1 Then
      Me.summaryPersonGrid.Columns(summaryPersonGrid.Columns.Count - 1).ItemStyle.CssClass = "report-text-totalSummary"
      Me.summaryPersonGrid.Columns(summaryPersonGrid.Columns.Count - 2).ItemStyle.CssClass = "report-text-total"
    End If
  End Sub

  Private Sub DisplayProjectItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
    ' Rows with only one cell are skipped, because the code below writes to cells 1 and 2.
    If e.Item.Cells.Count <= 1 Then Exit Sub

    ' In the footer row, cell 1 gets a label and cell 2 gets the footer total style.
    If e.Item.ItemType = ListItemType.Footer Then
      e.Item.Cells(1).Text = "All projects total:"
      e.Item.Cells(1).CssClass = "report-text-footerTotal"
      e.Item.Cells(2).CssClass = "report-footer-total"
      RemoveHandler CType(sender, DataGrid).ItemDataBound, AddressOf DisplayProjectItem
    ElseIf e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
      e.Item.Cells(2).CssClass = "report-text-totalSummary"
    End If
  End Sub

#End Region

End Class
