Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Web.Security
Imports ZalteRex.Reports
Imports System.Drawing
Imports System.Web.UI.WebControls

''' <summary>
''' Builds a printer-friendly project report page whose content is chosen entirely by query-string
''' values. Page_Load reads the report number, date range, project and, for some reports, a user or
''' day count into fields, then checks the project against the session's allowed project list. It
''' shows exactly one result table and calls the matching Bind method. Each Bind method creates a
''' report data source, fills its named parameters from those fields, binds it through a report
''' template into dgGrid1 and sometimes dgGrid2, and then sets a header label. Because the Bind
''' methods read the fields Page_Load sets, Page_Load must parse the request before any of them
''' runs. With export=html, the bound grids are then sent to Excel under that header.
''' </summary>
Public Class ProjectsPrint
    Inherits System.Web.UI.Page

    Protected WithEvents tblSummary As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblDetails As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents ReportType As Global.System.Web.UI.WebControls.RadioButtonList
    Protected WithEvents FromBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ToBox As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents DateFromCompare As Global.System.Web.UI.WebControls.CompareValidator
    Protected WithEvents DateToCompare As Global.System.Web.UI.WebControls.CompareValidator
    Protected WithEvents RangeValidator1 As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RangeValidator2 As Global.System.Web.UI.WebControls.RangeValidator
    Protected WithEvents RequiredFieldValidator1 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents RequiredFieldValidator2 As Global.System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblHeaderDet As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblTaskList As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblTaskDue As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblDelayed As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblHeaderTask As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderDue As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderDel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblPMProjects As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblPMSummary As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents tblEstimated As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lblEstimated As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblHeaderSum As Global.System.Web.UI.WebControls.Label
    Protected WithEvents dgGrid1 As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgGrid2 As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblTasksFor As Global.System.Web.UI.WebControls.Label
    Protected WithEvents tblTasksFor As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents Header As Global.System.Web.UI.WebControls.Label

    Protected RM As IResourceProvider
    Private curproj As Project
    Private bSummary As Boolean
    ''' <summary>
    ''' Set when the page object is constructed, before Page_Load runs. Only GetProjectID reads it,
    ''' when no single project was requested.
    ''' </summary>
    Private currentuser As User = UserService.Mapper.Find(TTSecurity.GetUserID)
    Dim RType As Integer
    Dim DFrom As DateTime
    Dim DTo As DateTime
    Dim ProjID As Integer, PM As String
    Dim userID As Object
    Dim DueDays As String
    ''' <summary>
    ''' True whenever an export parameter is present, whatever its value. Only the value "html"
    ''' triggers the Excel output at the end of Page_Load.
    ''' </summary>
    Private _exportmode As Boolean = False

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
    ''' Parses the request into fields, enforces project access, then dispatches on RType. Every
    ''' Bind method depends on the fields set here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RM = Configuration.ResourceProvider

        ' A missing RType converts to 0, which matches no Case below, so no table is bound and no
        ' header is chosen.
        RType = Convert.ToInt32(Request("RType"))
        If Not Request("DFrom") Is Nothing Then
            ' The query string is converted implicitly to DateTime. When the parameter is absent,
            ' DFrom keeps its default DateTime value, and so does DTo below.
            DFrom = Request("DFrom")
        End If
        If Not Request("DTo") Is Nothing Then
            DTo = Request("DTo")
        End If

        _exportmode = Not Request("export") Is Nothing

        ' Only the PM summary (6) and the tasks-for-user report (8) read userID, so it is left
        ' unset for other reports.
        If RType = 6 Or RType = 8 Then
            userID = Request("UserID")
        End If

        If RType = 4 Then
            ' Kept as the raw string. BindMyTasksDue converts it when adding days and also formats
            ' it into the header text.
            DueDays = Request("Days")
        End If


        ' A value of 0 means "all projects this user may report on". The Bind methods then pass
        ' the whole allowed-ID array instead of one ID.
        ProjID = Request("ProjName")

        ' A specific project must appear in the session's allowed list, otherwise the request is
        ' redirected to the access-denied page, which ends it. ProjID 0 skips this check because
        ' that path only ever queries the allowed list itself.
        If Not ProjID = 0 AndAlso Array.IndexOf(PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection)), ProjID) < 0 Then
            Response.Redirect("AccessDenied.aspx")
        End If

        ' curproj is set only for a nonzero ProjID. That is why the header code reads curproj.Name
        ' only inside "Not ProjID = 0" branches.
        If Not ProjID = 0 Then
            curproj = ProjectService.Mapper.Find(ProjID)
        Else
            curproj = Nothing
        End If

        ' Records which header label the chosen report fills, so the Excel export can use its text
        ' as the title.
        Dim lblHeader As Label
        ' Each case shows exactly one of the eight tables and binds the matching report. The
        ' numbers match the RepType enum, although the literals are used here.
        Select Case RType
            Case 1
                tblSummary.Visible = True
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblEstimated.Visible = False
                tblPMSummary.Visible = False
                tblTasksFor.Visible = False

                BindSummaryReports()
                lblHeader = lblHeaderSum
            Case 2
                tblSummary.Visible = False
                tblDetails.Visible = True
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblPMSummary.Visible = False
                tblEstimated.Visible = False
                tblTasksFor.Visible = False

                BindDetailedReports()
                lblHeader = lblHeaderDet
            Case 3
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = True
                tblDelayed.Visible = False
                tblPMSummary.Visible = False
                tblEstimated.Visible = False
                tblTasksFor.Visible = False

                BindMyTasks()
                lblHeader = lblHeaderTask
            Case 4
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = True
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblPMSummary.Visible = False
                tblEstimated.Visible = False
                tblTasksFor.Visible = False

                BindMyTasksDue()
                lblHeader = lblHeaderDue
            Case 5
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = True
                tblPMSummary.Visible = False
                tblEstimated.Visible = False
                tblTasksFor.Visible = False

                BindMyTasksDel()
                lblHeader = lblHeaderDel
            Case 6
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblPMSummary.Visible = True
                tblEstimated.Visible = False
                tblTasksFor.Visible = False

                BindSummaryForPM()
                lblHeader = lblPMProjects
            Case 7
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblPMSummary.Visible = False
                tblEstimated.Visible = True
                tblTasksFor.Visible = False

                BindEstVSActual()
                lblHeader = lblEstimated
            Case 8
                tblSummary.Visible = False
                tblDetails.Visible = False
                tblTaskDue.Visible = False
                tblTaskList.Visible = False
                tblDelayed.Visible = False
                tblPMSummary.Visible = False
                tblEstimated.Visible = False
                tblTasksFor.Visible = True

                BindTasksFor()
                lblHeader = lblTasksFor
        End Select

        ' Runs after the Bind call, so lblHeader already holds the report's title text. Both grids
        ' are passed even when the report filled only dgGrid1.
        If Request("export") = "html" Then
            Tools.ClientOpenDataGridsInExcel(Response, "ProjectReport", lblHeader.Text, dgGrid1, dgGrid2)
        End If
    End Sub


    ''' <summary>
    ''' Binds two grids for the same filters: the overall summary into dgGrid1, then the task-type
    ''' breakdown into dgGrid2.
    ''' </summary>
    Private Sub BindSummaryReports()
        BindProjectSummaryReport()
        BindProjectSummaryOnTaskType()
    End Sub

    ''' <summary>
    ''' Passes either the allowed-ID array or a single ID as ProjectID, together with the date
    ''' range. The header is composed afterwards from resource strings, the project name and the two
    ''' dates, with a closing parenthesis appended to match the resource text.
    ''' </summary>
    Private Sub BindProjectSummaryReport()
        Dim da As New RDS_ProjectSummary
        Dim a As New RT_ProjectSummary(da, Me.dgGrid1)

        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly

        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblHeaderSum.Text = RM.GetResourceString("proj") & curproj.Name & RM.GetResourceString("from") & DFrom & RM.GetResourceString("to") & DTo & ")"
        Else
            lblHeaderSum.Text = RM.GetResourceString("proj1") & DFrom & RM.GetResourceString("to") & DTo & ")"
        End If
    End Sub

    ''' <summary>
    ''' Uses the same ProjectID and date parameters as BindProjectSummaryReport but writes to
    ''' dgGrid2. It sets no header, because the summary report already set lblHeaderSum.
    ''' </summary>
    Private Sub BindProjectSummaryOnTaskType()
        Dim da As New RDS_ProjectSummaryTaskTypes
        Dim a As New RT_ProjectSummaryTaskTypes(da, Me.dgGrid2)

        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
    End Sub

    ''' <summary>
    ''' Rows are grouped by UserDisplayName through the plain ReportTemplate, rather than through a
    ''' dedicated template subclass as in the summary reports.
    ''' </summary>
    Private Sub BindDetailedReports()
        Dim da As New RDS_ProjectDetailed
        Dim a As New ReportTemplate(da, Me.dgGrid1)
        a.AddGroup("UserDisplayName")
        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblHeaderDet.Text = RM.GetResourceString("detproj") & curproj.Name & RM.getResourceString("from") & DFrom & RM.getResourceString("to") & DTo & ")"
        Else
            lblHeaderDet.Text = RM.GetResourceString("detproj1") & DFrom & RM.getResourceString("to") & DTo & ")"
        End If
    End Sub

    ''' <summary>
    ''' Handles only data rows (Item and AlternatingItem), so header and footer rows are never
    ''' shaded. A row turns gray when time on task exceeds its estimate. For example, 12 against 8
    ''' is shaded, while 8 against 8 is not. If either value is DBNull, the row is left as is.
    ''' </summary>
    Private Sub TaskEstVsActGridItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim row As DataRowView = CType(e.Item.DataItem, DataRowView)
            If Not IsDBNull(row("TimeOnTask")) AndAlso Not IsDBNull(row("EstDuration")) Then
                If row("TimeOnTask") > row("EstDuration") Then
                    e.Item.BackColor = Color.FromArgb(170, 170, 170)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Turns GroupFormatted off for every field first and then back on for ProjectTitle alone.
    ''' Reversing that order would let the loop clear ProjectTitle again. This path tests curproj
    ''' for Nothing instead of ProjID, which is equivalent because Page_Load sets curproj only when
    ''' ProjID is nonzero.
    ''' </summary>
    Private Sub BindEstVSActual()
        Dim da As New RDS_ProjectTasks
        Dim a As New RT_ProjectEstVsAct(da, Me.dgGrid1)
        da.FieldDescByName("TaskType").Width = -1
        da.FieldDescByName("EstCompletionDate").Width = -1
        da.FieldDescByName("CategoryName").Width = -1
        For Each fd As RDSFieldDescription In CType(da.FieldDescs, ArrayList)
            fd.GroupFormatted = False
        Next
        da.FieldDescByName("ProjectTitle").GroupFormatted = True

        If curproj Is Nothing Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = curproj.ProjectID
        End If


        da.ParamValue("DueDate") = Date.MaxValue
        da.ParamValue("UserID") = 0
        da.ParamValue("CurrentUserID") = TTSecurity.GetUserID
        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo
        ' reportType is 1 here, while the other task-list reports pass 0 to the same data source.
        da.ParamValue("reportType") = 1

        ' The handler must be attached before Bind so it sees each row as it is created.
        AddHandler a.GridItemDataBound, AddressOf TaskEstVsActGridItemDataBound
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblEstimated.Text = RM.GetResourceString("projest") & curproj.Name
        Else
            lblEstimated.Text = RM.GetResourceString("projest1")
        End If

    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object. That is a single Integer when a
    ''' project was chosen, otherwise an ID array. The array is built from PermissionService for the
    ''' current user and report type, not from the session list that the other methods use.
    ''' </summary>
    Protected Function GetProjectID()
        If Not curproj Is Nothing Then
            Return curproj.ProjectID
        Else
            Return PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(currentuser, ReportTypeEnum.ProjectReport))
        End If
    End Function

    ''' <summary>
    ''' Names for the RType query values that Page_Load dispatches on.
    ''' </summary>
    Enum RepType
        ProjSummary = 1
        Detailed = 2
        TaskList = 3
        TasksDue = 4
        Delayed = 5
        SummaryPM = 6
        EstVSActual = 7
        TasksFor = 8
    End Enum

    ''' <summary>
    ''' Fills two grids: tasks into dgGrid1 with UserID passed negated, then the project list into
    ''' dgGrid2 with UserID passed as given. For example, UserID=7 gives -7 to the first source and
    ''' 7 to the second.
    ''' </summary>
    Sub BindSummaryForPM()
        Dim da As ReportDataSource = New RDS_ProjectTasks()
        Dim a As New ReportTemplate(da, Me.dgGrid1)
        da.FieldDescByName("AssigneeDisplayName").Width = -1
        da.FieldDescByName("TaskType").Width = -1
        da.FieldDescByName("CategoryName").Width = -1
        da.FieldDescByName("TimeOnTask").Width = -1
        da.ParamValue("reportType") = 0
        da.ParamValue("ProjectID") = GetProjectID()
        da.ParamValue("DueDate") = Date.MaxValue

        ' userID holds the query-string text, so the unary minus relies on late-bound numeric
        ' conversion of that string.
        da.ParamValue("UserID") = -userID
        da.ParamValue("CurrentUserID") = TTSecurity.GetUserID()
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)

        da = New RDS_ProjectProjList
        a = New ReportTemplate(da, Me.dgGrid2)

        da.ParamValue("UserID") = userID
        ' GetProjectID may return a scalar, so the value is wrapped in a one-element Integer
        ' array. The project-list source therefore always receives an array.
        Dim ids As Object = GetProjectID()
        If Not ids.GetType.IsArray Then ids = New Integer() {CInt(ids)}

        da.ParamValue("ProjectID") = ids
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)

        ' The header names the user from the request, looked up again by ID, not the logged-in
        ' user.
        lblPMProjects.Text = RM.GetResourceString("projsum") & CType(UserService.Mapper.Find(userID), User).DisplayName
    End Sub

    ''' <summary>
    ''' Unlike the other reports, ProjID is passed through even when it is 0, without expanding it
    ''' to the allowed list. The user is looked up before binding so the header can show the display
    ''' name.
    ''' </summary>
    Private Sub BindTasksFor()
        Dim da As New RDS_ProjectTasksFor
        Dim a As New ReportTemplate(da, Me.dgGrid1)

        da.ParamValue("ProjectID") = ProjID
        da.ParamValue("UserID") = userID

        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo

        Dim ThisUser As User = UserService.Mapper.Find(userID)
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblTasksFor.Text = RM.GetResourceString("projTasksFor") & ThisUser.DisplayName & RM.GetResourceString("projTasksFor2") & curproj.Name
        Else
            lblTasksFor.Text = RM.GetResourceString("projTasksFor") & ThisUser.DisplayName & RM.GetResourceString("projTasksFor3")
        End If
    End Sub

    ''' <summary>
    ''' Lists tasks within the date range with no due-date limit (Date.MaxValue) and UserID 0.
    ''' Estimate and time columns get width -1, as in the due and delayed reports.
    ''' </summary>
    Sub BindMyTasks()
        Dim da As New RDS_ProjectTasks
        Dim a As New ReportTemplate(da, Me.dgGrid1)
        da.FieldDescByName("EstDuration").Width = -1
        da.FieldDescByName("TimeOnTask").Width = -1
        da.ParamValue("stdate") = DFrom
        da.ParamValue("endate") = DTo
        da.ParamValue("reportType") = 0
        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("DueDate") = Date.MaxValue
        da.ParamValue("UserID") = 0
        da.ParamValue("CurrentUserID") = TTSecurity.GetUserID()
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblHeaderTask.Text = RM.GetResourceString("projt") & curproj.Name
        Else
            lblHeaderTask.Text = RM.GetResourceString("projt1")
        End If
    End Sub

    ''' <summary>
    ''' No date range is set here. Instead, DueDate is today plus the requested number of days, so
    ''' Days=7 gives a cutoff one week from today.
    ''' </summary>
    Sub BindMyTasksDue()
        Dim da As New RDS_ProjectTasks
        Dim a As New ReportTemplate(da, Me.dgGrid1)
        da.FieldDescByName("EstDuration").Width = -1
        da.FieldDescByName("TimeOnTask").Width = -1
        da.ParamValue("reportType") = 0
        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("DueDate") = Date.Today.AddDays(DueDays)
        da.ParamValue("UserID") = 0
        da.ParamValue("CurrentUserID") = TTSecurity.GetUserID()
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            ' The resource string is used as a format pattern, with DueDays filling its
            ' placeholder. The project name is then appended.
            lblHeaderDue.Text = String.Format(RM.GetResourceString("projdue"), DueDays) & curproj.Name
        Else
            lblHeaderDue.Text = String.Format(RM.GetResourceString("projdue1"), DueDays)
        End If
    End Sub

    ''' <summary>
    ''' Same parameters as BindMyTasksDue, but the due date is fixed to today rather than offset by
    ''' a day count.
    ''' </summary>
    Sub BindMyTasksDel()
        Dim da As New RDS_ProjectTasks
        Dim a As New ReportTemplate(da, Me.dgGrid1)

        da.FieldDescByName("EstDuration").Width = -1
        da.FieldDescByName("TimeOnTask").Width = -1
        da.ParamValue("reportType") = 0
        If ProjID = 0 Then
            da.ParamValue("ProjectID") = PermissionService.GetIDsArray(CType(Session("ProjectReportsAllowedProjects"), EntityCollection))
        Else
            da.ParamValue("ProjectID") = ProjID
        End If
        da.ParamValue("DueDate") = Date.Today
        da.ParamValue("UserID") = 0
        da.ParamValue("CurrentUserID") = TTSecurity.GetUserID()
        a.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        a.Bind(Not _exportmode)
        If Not ProjID = 0 Then
            lblHeaderDel.Text = RM.GetResourceString("projdel") & curproj.Name
        Else
            lblHeaderDel.Text = RM.GetResourceString("projdel1")
        End If
    End Sub

End Class
