' Renders the page banner: the version label, the signed-in user's display name, an upgrade link
' for trial or unserialized licences, and a client-side script menu. On a first request Page_Load
' appends string constants from the nested Menu class to menuItem.InnerHtml in a fixed order,
' picking entries by permission checks on the current user, then copies the finished markup into
' session state through MenuInnerHtml. Postbacks stop after the version is set, so the menu is not
' rebuilt for them. findBtn_Click passes the search box text to Search.aspx through session, and
' Page_PreRender makes the Enter key in that box press the find button.
Imports System.Collections
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports ZalteRex.Web.Security
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Common
Imports System.Web
Imports System.Management
Imports Solvetix.Core

Public Class Banner
    Inherits LocalizedControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents userName As System.Web.UI.WebControls.Label
    Protected WithEvents findBtn As SharedControls.MyImageButton
    Protected WithEvents PlaceHolder1 As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents version As System.Web.UI.WebControls.Label
    Protected WithEvents lookFor As System.Web.UI.WebControls.TextBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Private Variables"

#End Region

#Region "Constants"

#End Region

#Region "Web controls"
    ''' <summary>
    ''' Receives the generated menu script; every append uses &amp;=, so any markup it already holds
    ''' stays in front of MNU_BEGIN.
    ''' </summary>
    Protected WithEvents menuItem As System.Web.UI.HtmlControls.HtmlGenericControl
    ''' <summary>
    ''' Shown or hidden on each first load, according to the licence serial type checked in
    ''' Page_Load.
    ''' </summary>
    Protected WithEvents hlUpgrade As System.Web.UI.HtmlControls.HtmlAnchor
#End Region

#Region "Variables"
    ''' <summary>
    ''' Session-backed, so the value is shared by every page of the same session, and each first
    ''' load of the banner overwrites it. A missing key reads back as an empty string, because
    ''' Convert.ToString turns Nothing into "".
    ''' </summary>
    Protected Property MenuInnerHtml() As String
        Get
            Return Convert.ToString(Session("menuInnerHtml"))
        End Get
        Set(ByVal Value As String)
            Session("menuInnerHtml") = Value
        End Set
    End Property
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' The menu is built from a fixed sequence of Menu constants, and permission checks decide
    ''' which optional pieces are appended. The order matters: the opening and closing pieces wrap
    ''' the script tag and its submenus, so they must stay in place around the optional items.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stopped on every exit: the postback exit, the catch below and the end of the method.
        Profiler.StartItem("Banner.ascx")

        ' Set before the postback and user checks, so the version shows on every request, even
        ' when one of those checks ends the method early.
        version.Text = Common.Configuration.Version
        ' On a postback the rest of the method is skipped, so the user name, upgrade link and menu
        ' are not recomputed.
        If (Me.IsPostBack = True) Then
            Profiler.StopItem("Banner.ascx")
            Exit Sub
        End If

        Dim user As User
        Try
            ' A principal that is not a CustomPrincipal (AccessDenied.aspx for an anonymous or
            ' unknown user) makes the cast throw; the banner then shows only the version.
            user = CType(HttpContext.Current.User, ZalteRex.Web.Security.CustomPrincipal).User
        Catch
            Profiler.StopItem("Banner.ascx")
            Exit Sub
        End Try

        userName.Text = user.DisplayName

        Dim projects As ProjectCollection

        '------------------------------------------------------------------
        Dim TopMenuItems = New ArrayList

        Dim fp As New ZalteRex.Licensing.FeatureProtector()
        ' Only the Trial and NotSerialized serial types show the upgrade link; any other serial
        ' type hides it. Or is not short-circuiting, so SerialType is read twice.
        If ((fp.SerialType = ZalteRex.Licensing.SerialNo.SerialTypeEnum.Trial) Or (fp.SerialType = ZalteRex.Licensing.SerialNo.SerialTypeEnum.NotSerialized)) Then
            hlUpgrade.Visible = True
        Else
            hlUpgrade.Visible = False
        End If


        '------------------------------------------------------------------

        ' --- BEGIN
        menuItem.InnerHtml &= Menu.MNU_BEGIN

        ' The projects submenu is added only for authenticated requests, while the sections below
        ' rely only on their own permission checks against user.
        If (Me.Request.IsAuthenticated = True) Then

            ' --- Table
            ' --- MENU ITEM - MY PROJECTS
            menuItem.InnerHtml &= Menu.MNU_PROJECTS_BEGIN

            ' --- MENU ITEM - PROJECTS \ TASK NAV
            If (PermissionService.CheckPermissionInAllProjects("ViewAllTasks", user) = True) Or PermissionService.CheckPermissionInAllProjects("ViewOwnTasks", user) = True Then
                ' Either the "all" or the "own" permission across all projects is enough to add
                ' the entry. Or evaluates both PermissionService calls even when the first returns
                ' True.
                menuItem.InnerHtml &= Menu.MNU_PROJ_TASKNAV
            End If

            ' --- MENU ITEM - PROJECTS \ BUG LIST
            If (PermissionService.CheckPermissionInAllProjects("ViewAllBugs", user) = True) Or PermissionService.CheckPermissionInAllProjects("ViewOwnBugs", user) = True Then
                menuItem.InnerHtml &= Menu.MNU_PROJ_BUGS
            End If

            ' --- MENU ITEM - PROJECTS \ REQUEST LIST
            If (PermissionService.CheckPermissionInAllProjects("ViewAllRequests", user) = True) Or PermissionService.CheckPermissionInAllProjects("ViewOwnRequests", user) = True Then
                menuItem.InnerHtml &= Menu.MNU_PROJ_REQUESTS
            End If

            ' --- MENU ITEM - PROJECTS \ SEARCH
            menuItem.InnerHtml &= Menu.MNU_PROJ_SEARCH


            ' --- END OF TABLE 
            menuItem.InnerHtml &= Menu.MNU_PROJECTS_END

        End If
       
        ' --- MENU ITEM - TIME LOG
        If PermissionService.CanList(user, ObjectTypeEnum.TimeEntry) Then
            ' The time log entry is added only if the user may list time entries; its separator
            ' travels in the same constant.
            menuItem.InnerHtml &= Menu.MNU_TIME_LOG
        End If
        ' --- MENU ITEM - REPORTS
        If PermissionService.CanList(user, ObjectTypeEnum.Project) Then

            ' Fetched only inside the reports branch and passed to every report check below. The
            ' user's ShowCompletedPjs option decides whether completed projects are included in
            ' that set.
            projects = ProjectService.Mapper.GetProjects(user.UserOptions.ShowCompletedPjs)

            ' Any result other than Denied counts as access, so a partial result still shows the
            ' item. Both branches open the reports submenu p2, so the report entries appended
            ' later always have a parent, whichever branch runs.
            If PermissionService.ProjectDemandListReportRight(user, ZalteRex.PermissionSystem.ReportTypeEnum.SummaryReport, projects) <> SecurityDemandListResultEnum.Denied Then
                menuItem.InnerHtml &= Menu.MNU_REPORTS_BEGIN

                menuItem.InnerHtml &= Menu.MNU_REP_SUMMARY

            Else
                ' Same reports heading as MNU_REPORTS_BEGIN but with an empty link target, and
                ' without the summary entry.
                menuItem.InnerHtml &= Menu.MNU_REPORTS_BEGIN_NOT_ACCESS
            End If

            ' Each report type is checked separately against the same project set, so, for
            ' example, a user denied ResourceReport but allowed BugReport sees only the bug entry.
            If PermissionService.ProjectDemandListReportRight(user, ZalteRex.PermissionSystem.ReportTypeEnum.ResourceReport, projects) <> SecurityDemandListResultEnum.Denied Then
                menuItem.InnerHtml &= Menu.MNU_REP_RESOURCE
            End If

            If PermissionService.ProjectDemandListReportRight(user, ZalteRex.PermissionSystem.ReportTypeEnum.ProjectReport, projects) <> SecurityDemandListResultEnum.Denied Then
                menuItem.InnerHtml &= Menu.MNU_REP_PROJECTS
            End If

            If PermissionService.ProjectDemandListReportRight(user, ZalteRex.PermissionSystem.ReportTypeEnum.BugReport, projects) <> SecurityDemandListResultEnum.Denied Then
                menuItem.InnerHtml &= Menu.MNU_REP_BUGS
            End If

            If PermissionService.ProjectDemandListReportRight(user, ZalteRex.PermissionSystem.ReportTypeEnum.RequestReport, projects) <> SecurityDemandListResultEnum.Denied Then
                menuItem.InnerHtml &= Menu.MNU_REP_REQS
            End If

            ' A single boolean check controls two entries: billing and Gantt appear together or
            ' not at all.
            If PermissionService.DemandBillingListRight(user, projects) Then
                menuItem.InnerHtml &= Menu.MNU_REP_BILL
                menuItem.InnerHtml &= Menu.MNU_REP_GANTT
            End If

            ' Added whenever the reports branch runs, with no report-specific check of its own.
            menuItem.InnerHtml &= Menu.MNU_REP_REPGEN

            If PermissionService.ProjectDemandListReportRight(user, ReportTypeEnum.CustomerReport, projects) <> SecurityDemandListResultEnum.Denied Then

                menuItem.InnerHtml &= Menu.MNU_REP_CUSTOMER

            End If

            ' Closes the p2 submenu opened by either reports begin constant, so it must come after
            ' every report entry.
            menuItem.InnerHtml &= Menu.MNU_REPORTS_END
        End If

        ' --- MENU ITEM - OPTIONS
        menuItem.InnerHtml &= Menu.MNU_OPTIONS

        ' --- MENU ITEM - ADMINISTRATION
        If PermissionService.CanList(user, ObjectTypeEnum.User) Then
            ' MNU_ADMIN carries its own separator and opens and closes its own p3 submenu.
            menuItem.InnerHtml &= Menu.MNU_ADMIN
        End If

        ' Closes the script block that MNU_BEGIN opened, so it must be the last piece appended.
        menuItem.InnerHtml &= Menu.MNU_END

        ' Stores the built markup in session only after a full first-load build; none of the early
        ' exits write it.
        MenuInnerHtml = menuItem.InnerHtml
        Profiler.StopItem("Banner.ascx")
    End Sub

    ''' <summary>
    ''' Hands the search text to Search.aspx through session state rather than the query string.
    ''' </summary>
    Private Sub findBtn_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles findBtn.Click
        ' Text that is empty or only whitespace after trimming does nothing, and the user stays on
        ' the current page.
        If lookFor.Text.Trim <> "" Then ' redirect to search page
            Session("search_text") = lookFor.Text.Trim
            ' The one-argument Redirect ends the current response, so nothing after this line runs
            ' for this request.
            Response.Redirect("Search.aspx")
        End If
    End Sub

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Uses ClientID so the handler names the button's rendered id even when the control sits
        ' inside a naming container. The attribute is added again on every request, including
        ' postbacks.
        lookFor.Attributes.Add("onKeyPress", "return clickElementOnEnter('" + Me.findBtn.ClientID + "', event);")
        ' Sends the output buffered so far to the client before rendering continues.
        Response.Flush()
    End Sub

#End Region

#Region "Methods"

#End Region

#Region "Classes"
    ''' <summary>
    ''' String pieces of the menu script. p0 is the top bar, p1 the projects submenu, p2 the reports
    ''' submenu and p3 the admin submenu; each submenu item names its heading (p0i1, p0i5 or p0i9)
    ''' as its second argument. Captions are braced tokens such as {MYPROJECTS}, not literal text.
    ''' </summary>
    Public Class Menu
        ' --- 'MY PROJECTS' MENU CONSTANTS
        Public Const MNU_BEGIN As String = "<script type=""text/javascript"" language=""JavaScript"">stm_bm([""menu6fa2"",430,"""",""images/blank.gif"",0,"""","""",0,0,250,0,1000,1,0,0,"""","""",0],this); " & vbCrLf & "stm_bp(""p0"",[0,4,0,0,2,3,17,7,100,"""",-2,"""",-2,50,0,0,""#999999"",""#4891c6"","""",3,0,0,""#000000""]);" & vbCrLf & "stm_ai(""p0i0"",[6,1,""#000000"",""images/separator.gif"",1,24,0]);" & vbCrLf
        ''' <summary>
        ''' Adds the projects heading and opens p1 with the project list as its first entry. The
        ''' optional entries have fixed ids (p1i0, p1i2 to p1i5), so leaving one out leaves a gap in
        ''' the numbering rather than renumbering the others.
        ''' </summary>
        Public Const MNU_PROJECTS_BEGIN As String = "stm_ai(""p0i1"",[0,""{MYPROJECTS}"","""","""",-1,-1,0,""ProjectList.aspx"",""_self"","""","""",""images/my_projects.gif"",""images/my_projects.gif"",16,14,0,"""","""",0,0,0,0,1,""#4891c6"",0,""#4891c6"",0,"""",""images/fon.gif"",3,3,0,0,""#FFFFF7"",""#000000"",""#FFFFFF"",""#ff9933"",""bold 11px Verdana"",""bold 11px Verdana"",0,0]);" & vbCrLf & "stm_bpx(""p1"",""p0"",[1,4,0,0,2,3,18,0]);" & vbCrLf & "stm_aix(""p1i1"",""p0i1"",[0,""{PROJECTLIST}"","""","""",-1,-1,0,""ProjectList.aspx"",""_self"","""","""",""images/projects.gif"",""images/projects.gif""]);" & vbCrLf
        Public Const MNU_PROJ_TASKNAV As String = "stm_aix(""p1i0"",""p0i1"",[0,""{DASHBOARD}"","""","""",-1,-1,0,""MyTasks.aspx"",""_self"","""","""",""images/dashboard.gif"",""images/dashboard.gif"",16,14]);" & vbCrLf & "stm_aix(""p1i2"",""p0i1"",[0,""{TASKLIST}"","""","""",-1,-1,0,""TaskNav2.aspx"",""_self"","""","""",""images/tasks.gif"",""images/tasks.gif"",14,18]);" & vbCrLf
        Public Const MNU_PROJ_BUGS As String = "stm_aix(""p1i3"",""p0i1"",[0,""{BUGLIST}"","""","""",-1,-1,0,""BugList.aspx"",""_self"","""","""",""images/bugs.gif"",""images/bugs.gif"",18,17]);" & vbCrLf
        Public Const MNU_PROJ_REQUESTS As String = "stm_aix(""p1i4"",""p0i1"",[0,""{REQUESTLIST}"","""","""",-1,-1,0,""RequestList.aspx"",""_self"","""","""",""images/requests.gif"",""images/requests.gif"",16]);" & vbCrLf
        Public Const MNU_PROJ_SEARCH As String = "stm_aix(""p1i5"",""p0i1"",[0,""{SEARCH}"","""","""",-1,-1,0,""Search.aspx"",""_self"","""","""",""images/search.gif"",""images/search.gif"",16,16]);" & vbCrLf
        ''' <summary>
        ''' Closes p1; it must follow the last projects entry appended.
        ''' </summary>
        Public Const MNU_PROJECTS_END As String = "stm_ep();" & vbCrLf

        ' --- 'TIME LOG' MENU ITEM CONSTANTS
        Public Const MNU_TIME_LOG As String = "stm_aix(""p0i2"",""p0i0"",[]);" & vbCrLf & "stm_aix(""p0i3"",""p0i1"",[0,""{TIMELOG}"","""","""",-1,-1,0,""TimeEntry.aspx"",""_self"","""","""",""images/time_log.gif"",""images/time_log.gif"",11]);" & vbCrLf

        ' --- 'REPORTS' MENU CONSTANTS
        Public Const MNU_REPORTS_BEGIN As String = "stm_aix(""p0i4"",""p0i0"",[]);" & vbCrLf & "stm_aix(""p0i5"",""p0i1"",[0,""{REPORTS}"","""","""",-1,-1,0,""Reports.aspx"",""_self"","""","""",""images/reports.gif"",""images/reports.gif"",13,16,0,"""","""",7,7]);stm_bpx(""p2"",""p1"",[]);"
        ''' <summary>
        ''' Must stay identical to MNU_REPORTS_BEGIN except for the empty link target, because
        ''' report entries attach to p0i5 and the submenu p2 that both constants open.
        ''' </summary>
        Public Const MNU_REPORTS_BEGIN_NOT_ACCESS As String = "stm_aix(""p0i4"",""p0i0"",[]);" & vbCrLf & "stm_aix(""p0i5"",""p0i1"",[0,""{REPORTS}"","""","""",-1,-1,0,"""",""_self"","""","""",""images/reports.gif"",""images/reports.gif"",13,16,0,"""","""",7,7]);stm_bpx(""p2"",""p1"",[]);"
        Public Const MNU_REP_SUMMARY As String = "stm_aix(""p2i0"",""p0i5"",[0,""{REPSUMMARY}"","""","""",-1,-1,0,""Reports.aspx"",""_self"","""","""",""images/summary_r.gif"",""images/summary_r.gif"",18]);"
        Public Const MNU_REP_RESOURCE As String = "stm_aix(""p2i1"",""p0i5"",[0,""{REPRESOURCES}"","""","""",-1,-1,0,""ResourcesRep.aspx"",""_self"","""","""",""images/resources_r.gif"",""images/resources_r.gif""]);"
        Public Const MNU_REP_PROJECTS As String = "stm_aix(""p2i2"",""p0i5"",[0,""{REPPROJECTS}"","""","""",-1,-1,0,""ProjectsRep.aspx"",""_self"","""","""",""images/projects_r.gif"",""images/projects_r.gif""]);"
        Public Const MNU_REP_BUGS As String = "stm_aix(""p2i3"",""p0i5"",[0,""{REPBUGS}"","""","""",-1,-1,0,""BugReps.aspx"",""_self"","""","""",""images/bugs_r.gif"",""images/bugs_r.gif""]);"
        Public Const MNU_REP_REQS As String = "stm_aix(""p2i4"",""p0i5"",[0,""{REPREQUESTS}"","""","""",-1,-1,0,""ReqsRep.aspx"",""_self"","""","""",""images/requests_r.gif"",""images/requests_r.gif""]);"
        Public Const MNU_REP_BILL As String = "stm_aix(""p2i5"",""p0i5"",[0,""{REPBILLING}"","""","""",-1,-1,0,""BillingRep.aspx"",""_self"","""","""",""images/billing_r.gif"",""images/billing_r.gif"",14]);"
        Public Const MNU_REP_GANTT As String = "stm_aix(""p2i6"",""p0i5"",[0,""{REPGANTT}"","""","""",-1,-1,0,""GanttRep.aspx"",""_self"","""","""",""images/gantt_chart_r.gif"",""images/gantt_chart_r.gif"",14,13]);"
        Public Const MNU_REP_REPGEN As String = "stm_aix(""p2i7"",""p0i5"",[0,""{REPREPGEN}"","""","""",-1,-1,0,""CustomReports.aspx"",""_self"","""","""",""images/report_generator_r.gif"",""images/report_generator_r.gif"",18]);"
        Public Const MNU_REP_CUSTOMER As String = "stm_aix(""p2i8"",""p0i5"",[0,""{REPCUSTOMER}"","""","""",-1,-1,0,""CustomerRep.aspx"",""_self"","""","""",""images/customer_r.gif"",""images/customer_r.gif"",15]);"
        ''' <summary>
        ''' Closes p2 and, unlike most of the other constants, adds no line break.
        ''' </summary>
        Public Const MNU_REPORTS_END As String = "stm_ep();"

        ' --- 'OPTIONS' MENU ITEM CONSTANTS
        Public Const MNU_OPTIONS As String = "stm_aix(""p0i6"",""p0i0"",[]);" & vbCrLf & "stm_aix(""p0i7"",""p0i1"",[0,""{OPTIONS}"","""","""",-1,-1,0,""UserOptions.aspx"",""_self"","""","""",""images/options.gif"",""images/options.gif"",16,17]);" & vbCrLf

        ' --- 'ADMINISTRATION' MENU ITEM CONSTANTS
        Public Const MNU_ADMIN As String = "stm_aix(""p0i8"",""p0i0"",[]);" & vbCrLf & "stm_aix(""p0i9"",""p0i1"",[0,""{ADMINISTRATION}"","""","""",-1,-1,0,""UserList.aspx"",""_self"","""","""",""images/admin.gif"",""images/admin.gif"",17,18]);" & vbCrLf & "stm_bpx(""p3"",""p1"",[]);" & vbCrLf & "stm_aix(""p3i0"",""p0i9"",[0,""{USERLIST}"","""","""",-1,-1,0,""UserList.aspx"",""_self"","""","""",""images/users_a.gif"",""images/users_a.gif"",17]);" & vbCrLf & "stm_aix(""p3i1"",""p0i9"",[0,""{ROLELIST}"","""","""",-1,-1,0,""RoleList.aspx"",""_self"","""","""",""images/roles_a.gif"",""images/roles_a.gif"",15,15]);" & vbCrLf & "stm_aix(""p3i2"",""p0i9"",[0,""{DEFAULTLISTS}"","""","""",-1,-1,0,""Administration.aspx"",""_self"","""","""",""images/default_list_a.gif"",""images/default_list_a.gif"",18]);" & vbCrLf & "stm_aix(""p3i3"",""p0i9"",[0,""{CUSTOMER_LIST}"","""","""",-1,-1,0,""CustomerList.aspx"",""_self"","""","""",""images/customer_list.gif"",""images/customer_list.gif"",18]);" & vbCrLf & "stm_aix(""p3i4"",""p0i9"",[0,""{CUSTOM_FIELDS}"","""","""",-1,-1,0,""CustomFieldsSetup.aspx"",""_self"","""","""",""images/custom_fields.gif"",""images/custom_fields.gif"",18]);" & vbCrLf & "stm_ep();" & vbCrLf & "stm_aix(""p0i10"",""p0i0"",[]);" & vbCrLf & "stm_ep();" & vbCrLf

        ' --- 'END' MENU ITEM CONSTANTS
        Public Const MNU_END As String = "stm_em();</script>"
    End Class
#End Region

End Class
