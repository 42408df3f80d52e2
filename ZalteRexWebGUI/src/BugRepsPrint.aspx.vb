Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common.Tools
Imports ZalteRex.Reports
Imports System.Web.UI.WebControls

''' <summary>
''' Renders a printer-friendly bug report from query-string parameters. It shows either a
''' per-project time-spent summary in dgBugs or a bug list in dgMyBugs, and can send the grids to
''' the client as an Excel-openable file. Page_Load reads the request and the current user, checks
''' project access, picks a grid by Type and binds it. Each bind method fills ReportTemplate
''' data-source parameters, binds, then sets lblHeader. Export runs last because it reads
''' lblHeader.Text, which the bind methods set.
''' </summary>
Public Class BugRepsPrint
    Inherits System.Web.UI.Page
    Protected RM As ZalteRex.Common.IResourceProvider
    Private curproj As Project
    Private DFrom As String
    Private DTo As String
    Private ProjName As String
    Private UserID As Integer
    Private bSummary As Boolean
    Private filtered As Integer
    Private curuser As User
    Private [Type] As String
    Private RepType As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RM = ZalteRex.Common.Configuration.ResourceProvider
        [Type] = Request("Type")
        DFrom = Request("DFrom")
        DTo = Request("DTo")
        UserID = ZalteRex.Web.Security.TTSecurity.GetUserID
        ProjName = Request("ProjName")
        curuser = UserService.Mapper.Find(UserID)
        ' ProjName "0" means all permitted projects and skips this check. Any other value is
        ' converted with CInt, which throws on non-numeric text, and must appear among the IDs of
        ' projects the user may view in bug reports; otherwise the user is redirected to
        ' AccessDenied.aspx.
        If ProjName <> "0" AndAlso Array.IndexOf(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.BugReport)), CInt(ProjName)) < 0 Then Response.Redirect("AccessDenied.aspx")
        RepType = Request("RepType")

        ' Only Type exactly "1" selects the summary; any other value, including a missing one,
        ' gives the bug list.
        If [Type] = "1" Then
            bSummary = True
        Else
            bSummary = False
        End If

        If ProjName <> "0" Then
            curproj = ProjectService.Mapper.Find(ProjName)
        Else
            ' An empty Project stands in for "all projects", so the header code later falls to its
            ' generic branch when its ProjectID is zero.
            curproj = New Project
        End If
        If bSummary Then
            dgBugs.Visible = True
            dgMyBugs.Visible = False
            BindSummaryReports()
        Else
            dgBugs.Visible = False
            dgMyBugs.Visible = True
            BindMyBugs()
        End If

        ' Runs after binding so the grids and header already hold the data being exported.
        If Request("export") = "html" Then
            ClientOpenDataGridsInExcel(Response, "BugReport", lblHeader.Text, dgBugs, dgMyBugs)
        End If
    End Sub

    Private Sub BindMyBugs()
        Dim bugsReportDS As New RDS_ListOfAllBugs
        With New ReportTemplate(bugsReportDS, dgMyBugs)
            bugsReportDS.ParamValue("dtFrom") = DFrom
            bugsReportDS.ParamValue("dtTo") = DTo

            ' For all projects, RepType is forced to 1 and the permitted project IDs are passed.
            ' For a single project, the request's RepType is used and projects is set to 0.
            If ProjName = "0" Then
                bugsReportDS.ParamValue("RepType") = 1
                bugsReportDS.ParamValue("UserID") = curuser.UserID
                bugsReportDS.ParamValue("ProjID") = ProjName
                bugsReportDS.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.BugReport))

                .Mode = ReportTemplate.ModeEnum.PrinterFriendly
                ' Bind receives False only when the request is an html export.
                .Bind(Request("export") <> "html")
            Else
                bugsReportDS.ParamValue("RepType") = RepType
                bugsReportDS.ParamValue("UserID") = curuser.UserID
                bugsReportDS.ParamValue("ProjID") = ProjName
                bugsReportDS.ParamValue("projects") = 0
                .Mode = ReportTemplate.ModeEnum.PrinterFriendly
                .Bind(Request("export") <> "html")
            End If
        End With

        ' ProjectID is used as a Boolean: any nonzero ID gives the project-named header, and zero
        ' gives the generic one.
        If curproj.ProjectID Then
            lblHeader.Text = RM.GetResourceString("buglfr") & curproj.Name
        Else
            lblHeader.Text = RM.GetResourceString("buglfr2")
        End If
    End Sub

    Private Sub BindSummaryReports()
        BindProjectSummaryReport()
    End Sub

    Private Sub BindProjectSummaryReport()
        Dim proj_summary_ds As New RDS_BugTimeSpent
        With New ReportTemplate(proj_summary_ds, dgBugs)
            ' QUserID takes the ID from the security layer, while BindMyBugs passes
            ' curuser.UserID.
            proj_summary_ds.ParamValue("QUserID") = UserID

            proj_summary_ds.ParamValue("dtFrom") = DFrom
            proj_summary_ds.ParamValue("dtTo") = DTo
            proj_summary_ds.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.BugReport))

            proj_summary_ds.ParamValue("ProjID") = ProjName

            ' Rows are grouped by ProjectID, with ProjectTitle as each group's caption.
            .AddGroup("ProjectID", "ProjectTitle")

            .Mode = ReportTemplate.ModeEnum.PrinterFriendly
            .Bind(Request("export") <> "html")
        End With

        If curproj.ProjectID Then
            ' The dates are HTML-encoded because they come straight from the request into label
            ' text.
            lblHeader.Text = RM.GetResourceString("bugfr") & curproj.Name & RM.GetResourceString("from") & Server.HtmlEncode(DFrom) & RM.GetResourceString("to") & Server.HtmlEncode(DTo) & ")."
        Else
            lblHeader.Text = RM.GetResourceString("bugfr2") & Server.HtmlEncode(DFrom) & RM.GetResourceString("to") & Server.HtmlEncode(DTo) & ")"
        End If
    End Sub

    ''' <summary>
    ''' A DataGrid shows a new page only after rebinding, so the index is set first and then the
    ''' data is bound again.
    ''' </summary>
    Private Sub dgMyBugs_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs)
        dgMyBugs.CurrentPageIndex = e.NewPageIndex
        BindMyBugs()
    End Sub

    Private Sub dgMyBugs_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim item As DataGridItem = e.Item
        Dim cell As TableCell
        If item.ItemType = ListItemType.Pager Then
            dgMyBugs.PagerStyle.HorizontalAlign = HorizontalAlign.Left
            cell = item.Cells(0)
            ' The original pager cell gives up two columns for the two cells added below, so the
            ' row keeps its width. For example, a span of 6 becomes 4, plus two one-column cells.
            cell.ColumnSpan -= 2
            item.Cells.AddAt(0, New TableCell)
            ' Index 0 is now the newly inserted empty cell, so it ends up holding just the "page"
            ' label.
            item.Cells(0).Text = RM.GetResourceString("page") & item.Cells(0).Text
            item.Cells(0).HorizontalAlign = HorizontalAlign.Right
            item.Cells.Add(New TableCell)
            ' Cells(2) is the cell appended at the end. It shows the 1-based page:
            ' CurrentPageIndex 0 of PageCount 3 formats as 1 and 3.
            item.Cells(2).Text = String.Format(RM.GetResourceString("page01"), dgMyBugs.CurrentPageIndex + 1, dgMyBugs.PageCount)
            item.Cells(2).HorizontalAlign = HorizontalAlign.Right
        End If
        item = Nothing
    End Sub

End Class
