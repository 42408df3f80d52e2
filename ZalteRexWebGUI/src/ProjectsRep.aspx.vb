Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

' Project reports: picks the report kind, project, dates, user and days that ProjectsPrint.aspx reads,
' and keeps the projects the user may report on in Session("ProjectReportsAllowedProjects").
Public Class ProjectsRep
    Inherits LocalizedPage

    Protected WithEvents listReportType As RadioButtonList
    Protected WithEvents listProject As DropDownList
    Protected WithEvents listUser As DropDownList
    Protected WithEvents fromDate As JSCalendar.JSCalendarControl
    Protected WithEvents toDate As JSCalendar.JSCalendarControl
    Protected WithEvents textDays As TextBox
    Protected WithEvents buttonRefresh As SharedControls.MyImageButton
    Protected WithEvents hlPrintReport As HyperLink
    Protected WithEvents hlExport As HyperLink

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim projects As ProjectCollection = PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ProjectReport)
        If PermissionService.ProjectDemandListReportRight(CurrentUser, ReportTypeEnum.ProjectReport, projects) = SecurityDemandListResultEnum.Denied Then
            Response.Redirect("AccessDenied.aspx")
        End If
        Session("ProjectReportsAllowedProjects") = projects
        If Not IsPostBack Then
            listProject.Items.Add(New ListItem("(All projects)", "0"))
            For Each p As Project In projects
                listProject.Items.Add(New ListItem(p.Name, CStr(p.ProjectID)))
            Next
            For Each r As DataRow In UserService.Mapper.GetUserList().Rows
                listUser.Items.Add(New ListItem(CStr(r("DisplayName")), CStr(r("UserID"))))
            Next
            listUser.SelectedValue = CStr(CurrentUser.UserID)
            Dim fDate As New Date(Now.Year, Now.Month, 1)
            fromDate.Date = CStr(fDate)
            toDate.Date = CStr(fDate.AddMonths(1).AddDays(-1))
        End If
        hlPrintReport.NavigateUrl = "ProjectsPrint.aspx?RType=" & listReportType.SelectedValue & "&DFrom=" & fromDate.Date & "&DTo=" & toDate.Date & _
            "&ProjName=" & listProject.SelectedValue & "&UserID=" & listUser.SelectedValue & "&Days=" & textDays.Text
        hlExport.NavigateUrl = hlPrintReport.NavigateUrl & "&export=html"
    End Sub

End Class
