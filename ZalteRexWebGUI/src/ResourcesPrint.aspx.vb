Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.DataFacade
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Reports
Imports ZalteRex.Templates

Partial Public Class ResourcesPrint
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Fetched in Page_Load and used for all localized header text.
    ''' </summary>
    Protected RM As IResourceProvider
    Private bSummary As Boolean
    Private DFrom As String
    Private DTo As String
    ''' <summary>
    ''' Subject of the report, read from the UserID query value; curuser is the mapped user object
    ''' for it.
    ''' </summary>
    Private UserID As Integer
    Private curuser As User
    ''' <summary>
    ''' The logged-in viewer, whose rights decide which projects and rows the reports may include.
    ''' </summary>
    Private CurrentUser As User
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
    ''' Everything comes from the query string on every request: RType picks summary or detailed,
    ''' DFrom/DTo give the date range, and Export=html turns the rendered grids into a spreadsheet
    ''' download.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sType As String
        RM = Configuration.ResourceProvider
        sType = Request("RType")
        DFrom = Request("DFrom")
        DTo = Request("DTo")
        UserID = CInt(Request("UserID"))
        curuser = UserService.Mapper.Find(Me.UserID)

        CurrentUser = UserService.Mapper.Find(ZalteRex.Web.Security.TTSecurity.GetUserID)

        If Not IsPostBack Then
        End If
        ' Only RType "1" gives the summary; any other value, or none at all, gives the detailed
        ' report.
        If sType = "1" Then
            bSummary = True
        Else
            bSummary = False
        End If
        If bSummary = True Then
            tblSummary.Visible = True
            tblDetails.Visible = False
            BindSummaryReports()
        Else
            tblSummary.Visible = False
            tblDetails.Visible = True
            BindDetailedReports()
        End If

        ' The grids and header labels are bound above, so the export contains the report data.
        ' ASP.NET request keys ignore case, so this matches the "export" checks made in the Bind
        ' methods.
        If Request("Export") = "html" Then
            If bSummary Then
                Tools.ClientOpenDataGridsInExcel(Response, "ResourceReport", lblHeaderSum.Text, dgPersonSummary, dgPersonTasks)
            Else
                Tools.ClientOpenDataGridsInExcel(Response, "ResourceReport", lblHeaderDet.Text, dgPersonDetailed)
            End If
        End If
    End Sub

    Private Sub BindSummaryReports()

        BindUserSummaryReport()
        BindUserSummaryOnTaskType()
    End Sub

    Private Sub BindUserSummaryReport()
        Dim oReportDS As RDS_ResourceUserSummary
        Dim oReportTemplate As ReportTemplate
        oReportDS = New RDS_ResourceUserSummary
        oReportTemplate = New ReportTemplate(oReportDS, Me.dgPersonSummary)
        ' Rows are grouped by project, with the title as the group label.
        oReportTemplate.AddGroup("ProjectID", "ProjectTitle")

        oReportDS.ParamValue("userid") = curuser.UserID
        ' CDate parses the raw query text with the current culture and throws if the text is not a
        ' date.
        oReportDS.ParamValue("stdate") = CDate(DFrom)
        oReportDS.ParamValue("endate") = CDate(DTo)
        ' The project list is limited to those the viewer may use for resource reports, not those
        ' of the subject user.
        oReportDS.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport))
        oReportDS.ParamValue("showall") = True

        oReportTemplate.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        ' Passes False when an export is requested.
        oReportTemplate.Bind(Not (Request("export") = "html"))
        ' The header is built from resource strings, the subject's name and the raw date text as
        ' it arrived in the query.
        lblHeaderSum.Text = RM.GetResourceString("resr") & curuser.DisplayName & RM.GetResourceString("from") & DFrom & RM.GetResourceString("to") & DTo & ")"
    End Sub

    Private Sub BindUserSummaryOnTaskType()
        Dim oReportDS As RDS_ResourceUserTaskTypes
        Dim oReportTemplate As ReportTemplate
        oReportDS = New RDS_ResourceUserTaskTypes
        oReportTemplate = New ReportTemplate(oReportDS, Me.dgPersonTasks)
        ' This second summary groups by task type and also passes the viewer's ID as QUserID.
        oReportTemplate.AddGroup("TaskType")
        oReportDS.ParamValue("userid") = curuser.UserID
        oReportDS.ParamValue("stdate") = CDate(DFrom)
        oReportDS.ParamValue("endate") = CDate(DTo)
        oReportDS.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport))
        oReportDS.ParamValue("showall") = True
        oReportDS.ParamValue("QUserID") = CurrentUser.UserID

        oReportTemplate.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        oReportTemplate.Bind(Not (Request("export") = "html"))
    End Sub

    Private Sub BindDetailedReports()
        Dim oReportDS As RDS_ResourceDetailed
        Dim oReportTemplate As ReportTemplate
        oReportDS = New RDS_ResourceDetailed
        oReportTemplate = New ReportTemplate(oReportDS, Me.dgPersonDetailed)
        ' Nested grouping runs from project to entry date to task.
        oReportTemplate.AddGroup("ProjectID", "ProjectTitle", "EntryDate", "TaskID", "TaskTitle")
        oReportDS.ParamValue("UserID") = curuser.UserID
        oReportDS.ParamValue("QUserID") = CurrentUser.UserID

        oReportDS.ParamValue("stdate") = CDate(DFrom)
        oReportDS.ParamValue("endate") = CDate(DTo)
        oReportDS.ParamValue("projects") = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ResourceReport))

        ' All sets ShowAll to True and Own sets it to False; Denied redirects, and
        ' Response.Redirect ends the response, so the binding below does not run.
        Select Case PermissionService.DemandListRight(CurrentUser, ObjectTypeEnum.Task)
            Case SecurityDemandListResultEnum.All
                oReportDS.ParamValue("ShowAll") = True
            Case SecurityDemandListResultEnum.Own
                oReportDS.ParamValue("ShowAll") = False
            Case SecurityDemandListResultEnum.Denied
                Response.Redirect("AccessDenied.aspx")
        End Select

        oReportTemplate.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        oReportTemplate.Bind(Not (Request("export") = "html"))
        lblHeaderDet.Text = RM.GetResourceString("detresr") & curuser.DisplayName & RM.GetResourceString("from") & DFrom & RM.GetResourceString("to") & DTo & ")"
    End Sub
End Class
