Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Reports

' Print version of the summary report (Reports.aspx) for the period ReportsPrint.aspx?stdate=…&endate=…;
' with export=html the grids are sent as a file instead. The grids are bound as Reports.aspx binds them.
Public Class ReportsPrint
    Inherits NavigatedPage

    Protected WithEvents lblHeader As Label
    Protected WithEvents summaryPersonGrid As DataGrid
    Protected WithEvents summaryProjectGrid As DataGrid
    Protected WithEvents summaryCategoryGrid As DataGrid
    Protected WithEvents summaryCustomerGrid As DataGrid

    Private stdate, endate As Date
    Private projects As Object()

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        stdate = CDate(Request("stdate"))
        endate = CDate(Request("endate"))
        projects = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.SummaryReport))

        BindReport(New RDS_Summary, summaryPersonGrid, "UserDisplayName")
        BindReport(New RDS_SummaryProjects, summaryProjectGrid, Nothing)
        BindReport(New RDS_SummaryCategory, summaryCategoryGrid, "Category")
        BindReport(New RDS_SummaryCustomer, summaryCustomerGrid, "Customer")
        lblHeader.Text = "Summary report from " & stdate.ToShortDateString & " to " & endate.ToShortDateString

        If Request("export") = "html" Then
            Tools.ClientOpenDataGridsInExcel(Response, "SummaryReport", lblHeader.Text, summaryPersonGrid, summaryProjectGrid, summaryCategoryGrid, summaryCustomerGrid)
        End If
    End Sub

    Private Sub BindReport(ByVal rds As ReportDataSourceCommand, ByVal grid As DataGrid, ByVal group As String)
        Dim rt As New ReportTemplate(rds, grid)
        If Not group Is Nothing Then rt.AddGroup(group)
        rds.ParamValue("stdate") = stdate
        rds.ParamValue("endate") = endate
        rds.ParamValue("projects") = projects
        rt.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        rt.Bind(Not (Request("export") = "html"))
    End Sub

End Class
