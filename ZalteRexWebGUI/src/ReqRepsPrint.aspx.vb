Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations
Imports ZalteRex.Reports

' Print version of the requests report (ReqsRep.aspx): ReqRepsPrint.aspx?DFrom=…&DTo=…&ProjName=<project ID, 0 for
' all>&Type=1 (time spent on requests) or 2 (all requests); with export=html the grid is sent as a file instead.
' The grid is bound as ReqsRep.aspx binds it.
Public Class ReqRepsPrint
    Inherits NavigatedPage

    Protected WithEvents lblHeader As Label
    Protected WithEvents gridReqs As DataGrid

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim DFrom As Date = Date.Parse(Request("DFrom"))
        Dim DTo As Date = Date.Parse(Request("DTo"))
        Dim ProjName As String = Request("ProjName")
        Dim projects As Object() = PermissionService.GetIDsArray(PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.RequestReport))
        Dim rt As ReportTemplate
        If ProjName <> "0" AndAlso Array.IndexOf(projects, CInt(ProjName)) < 0 Then Response.Redirect("AccessDenied.aspx")

        If Request("Type") = "1" Then
            Dim rdsTime As New RDS_ReqTimeSpent
            rt = New ReportTemplate(rdsTime, gridReqs)
            rdsTime.ParamValue("QUserID") = CurrentUser.UserID
            rdsTime.ParamValue("dtFrom") = DFrom
            rdsTime.ParamValue("dtTo") = DTo
            rdsTime.ParamValue("projects") = projects
            rdsTime.ParamValue("ProjID") = ProjName
            rt.AddGroup("ProjectID", "ProjectTitle")
            lblHeader.Text = "Time spent on requests"
        Else
            Dim rdsAll As New RDS_ListOfAllRequests
            rt = New ReportTemplate(rdsAll, gridReqs)
            rt.NeedFormating = True
            rdsAll.ParamValue("dtFrom") = DFrom
            rdsAll.ParamValue("dtTo") = DTo
            rdsAll.ParamValue("UserID") = CurrentUser.UserID
            ' As on the report page: all projects are RepType 1 with the allowed projects, one project RepType 2.
            If ProjName = "0" Then
                rdsAll.ParamValue("RepType") = 1
                rdsAll.ParamValue("ProjID") = 0
                rdsAll.ParamValue("projects") = projects
            Else
                rdsAll.ParamValue("RepType") = 2
                rdsAll.ParamValue("ProjID") = CInt(ProjName)
                rdsAll.ParamValue("projects") = 0
            End If
            lblHeader.Text = "All requests"
        End If
        rt.Mode = ReportTemplate.ModeEnum.PrinterFriendly
        rt.Bind(Not (Request("export") = "html"))

        If ProjName = "0" Then
            lblHeader.Text &= " of all projects"
        Else
            lblHeader.Text &= " of project " & CType(ProjectService.Mapper.Find(CInt(ProjName)), Project).Name
        End If
        lblHeader.Text &= " from " & DFrom.ToShortDateString & " to " & DTo.ToShortDateString

        If Request("export") = "html" Then
            Tools.ClientOpenDataGridsInExcel(Response, "RequestReport", lblHeader.Text, gridReqs)
        End If
    End Sub

End Class
