Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Mail
Imports System.Security.Principal
Imports ZalteRex.Web.Security
Imports System.Web.Security


Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.ObjectMapping
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Reports

Imports ZalteRex.Common

''' <summary>
''' Page that shows the customer report in printer-friendly form. The RType request value picks
''' either the two summary grids or the one detailed grid, and when export=html is also requested
''' the same grids are sent to the client for Excel.
''' </summary>
Public Class CustRepPrint
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Assigned at the start of Page_Load from Configuration.ResourceProvider, so it is set before
    ''' any bind method builds header text from it.
    ''' </summary>
    Protected RM As IResourceProvider


    Protected WithEvents dgConsSum As System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgTaskTypes As System.Web.UI.WebControls.DataGrid

    Protected WithEvents dgCustDet As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tblSummary As System.Web.UI.HtmlControls.HtmlTable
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

    ''' <summary>
    ''' True only when RType is exactly "0". Any other value, including a missing one, selects the
    ''' detailed report.
    ''' </summary>
    Dim bSummary As Boolean
    ''' <summary>
    ''' Raw request values. ProjName holds a numeric project ID, and a value of 0 means no single
    ''' project is chosen, so the report covers every project the user may report on.
    ''' </summary>
    Dim DFrom, DTo, ProjName As String
    ''' <summary>
    ''' Filled from the mapper only for a non-zero ProjName. Otherwise an empty Project is used,
    ''' whose Name is never read because the headers then take the cust2/detcust2 branch.
    ''' </summary>
    Dim curproj As Project
    Dim curuser As User
    Dim UserID As String
    Protected WithEvents lblDFrom As System.Web.UI.WebControls.Label
    Protected WithEvents lblDTo As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderSum As System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderDet As System.Web.UI.WebControls.Label
    Protected WithEvents tblDetails As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Steps run in this order: read the request, load the user, check access, load the project,
    ''' bind the grids, then export. The export step reads header labels and grids that the bind
    ''' step fills in.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here

        RM = Configuration.ResourceProvider

        Dim ReportTypeVal As String
        ReportTypeVal = Request.Item("RType")
        DFrom = Request.Item("DFrom")
        DTo = Request.Item("DTo")
        ProjName = Request.Item("ProjName")
        UserID = TTSecurity.GetUserID

        curuser = UserService.Mapper.Find(UserID)
        ' A specific project must be one of the IDs returned for this user and the customer report
        ' type, or the request goes to AccessDenied.aspx. Redirect with a single argument ends the
        ' current response, so binding does not run.
        If CType(ProjName, Double) <> 0 AndAlso Array.IndexOf(PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.CustomerReport)), CInt(ProjName)) < 0 Then Response.Redirect("AccessDenied.aspx")

        If CType(ProjName, Double) <> 0 Then
            curproj = ProjectService.Mapper.Find(ProjName)
        Else
            curproj = New Project
        End If


        If ReportTypeVal = "0" Then
            bSummary = True
        Else : bSummary = False
        End If

        If bSummary = True Then
            BindSummaryReports()
        Else : BindDetailedReports()
        End If

        ' On export the grids were bound with Bind(False), because the argument passed is Not
        ' export. The filled grids and header label are then handed to ClientOpenDataGridsInExcel.
        If Request.Item("export") = "html" Then
            If bSummary = True Then
                Tools.ClientOpenDataGridsInExcel(Response, "CustomerReport", lblHeaderSum.Text, dgConsSum, dgTaskTypes)
            Else
                Tools.ClientOpenDataGridsInExcel(Response, "CustomerReport", lblHeaderDet.Text, dgCustDet)
            End If
        End If

    End Sub


    ''' <summary>
    ''' The summary view fills two grids, dgConsSum and then dgTaskTypes, and both stay inside
    ''' tblSummary.
    ''' </summary>
    Private Sub BindSummaryReports()
        BindCustSummaryReport()
        BindUserSummaryOnTaskType()
    End Sub
    Private Sub BindCustSummaryReport()

        Dim OutData As New RDS_CustomerRepSummary
        Dim rt As ReportTemplate = New ReportTemplate(OutData, dgConsSum)
        ' Each report data source receives the same four parameters: the date range, the array of
        ' permitted project IDs, and the selected ID, where 0 means all permitted projects.
        OutData.ParamValue("dtFrom") = DFrom
        OutData.ParamValue("dtTo") = DTo
        OutData.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.CustomerReport))
        OutData.ParamValue("ProjID") = ProjName

        ' Rows are grouped by ProjectID, and each group is labelled with ProjectTitle.
        rt.AddGroup("ProjectID", "ProjectTitle")

        rt.Mode = ReportTemplate.ModeEnum.PrinterFriendly

        rt.Bind(Not (Request.Item("export") = "html"))

        If CType(ProjName, Double) <> 0 Then
            ' Only the request dates are HTML-encoded here. The closing parenthesis is appended in
            ' code on both branches.
            lblHeaderSum.Text = RM.GetResourceString("cust") & " " & curproj.Name & " " & RM.GetResourceString("from") & " " & Server.HtmlEncode(DFrom) & " " & RM.GetResourceString("to") & " " & Server.HtmlEncode(DTo) & ")"
        Else
            lblHeaderSum.Text = RM.GetResourceString("cust2") & " " & Server.HtmlEncode(DFrom) & " " & RM.GetResourceString("to") & " " & Server.HtmlEncode(DTo) & ")"
        End If


        ' Show the summary table and hide the details table. BindDetailedReports does the reverse.
        tblSummary.Visible = True
        tblDetails.Visible = False
    End Sub

    Private Sub BindUserSummaryOnTaskType()

        Dim OutData As New RDS_CustomerRepSummaryOnTaskTypes
        Dim rt As ReportTemplate = New ReportTemplate(OutData, dgTaskTypes)
        OutData.ParamValue("dtFrom") = DFrom
        OutData.ParamValue("dtTo") = DTo
        OutData.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.CustomerReport))
        OutData.ParamValue("ProjID") = ProjName

        rt.AddGroup("ProjectID", "ProjectTitle")

        rt.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        rt.Bind(Not (Request.Item("export") = "html"))
        tblSummary.Visible = True
        tblDetails.Visible = False
    End Sub

    ''' <summary>
    ''' Binds the single detailed grid. It uses the same parameters, grouping and mode as the
    ''' summary grids, and it sets the detailed header label.
    ''' </summary>
    Private Sub BindDetailedReports()
        Dim OutData As New RDS_CustomerRepDetailed
        Dim rt As ReportTemplate = New ReportTemplate(OutData, dgCustDet)
        OutData.ParamValue("dtFrom") = DFrom
        OutData.ParamValue("dtTo") = DTo
        OutData.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(curuser, ReportTypeEnum.CustomerReport))
        OutData.ParamValue("ProjID") = ProjName

        rt.AddGroup("ProjectID", "ProjectTitle")

        rt.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        rt.Bind(Not (Request.Item("export") = "html"))

        If CType(ProjName, Double) <> 0 Then
            lblHeaderDet.Text = RM.GetResourceString("detcust") & " " & curproj.Name & " " & RM.GetResourceString("from") & " " & Server.HtmlEncode(DFrom) & " " & RM.GetResourceString("to") & " " & Server.HtmlEncode(DTo) & ")"
        Else
            lblHeaderDet.Text = RM.GetResourceString("detcust2") & " " & Server.HtmlEncode(DFrom) & " " & RM.GetResourceString("to") & " " & Server.HtmlEncode(DTo) & ")"
        End If

        tblSummary.Visible = False
        tblDetails.Visible = True
        
    End Sub
End Class
