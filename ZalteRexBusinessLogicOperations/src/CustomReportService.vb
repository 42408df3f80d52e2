' Sets a report template's datasource parameters to the project IDs the querying user may see,
' then asks the report generator for the data. A projects datasource gets ProjectIDs straight from
' the authorized list. Task, bug, request and time-entry datasources read each allowed project's
' permission XML and fill an all-items and an own-items ID array. These arrays and the user ID go
' into whichever of those parameters the template declares.
Imports ZalteRex.DataFacade
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports ZalteRex.PermissionSystem.Service
Imports ReportGenerator.Entities
Imports ReportGenerator.Operations

#If (COMPACTFX = 0) Then

Public Class CustomReportService

    Public Shared Function GetReportData(ByVal templ As Template, ByVal queryUser As User) As Object
        Dim ViewAllPermission, ViewOwnPermission As String
        ' Both arrays start as {0}. allProjects grows and then fills its new last slot, while
        ' ownProjects fills its last slot and then grows. With view-all on project 3 and view-own
        ' on projects 5 and 9, they end as {0,3} and {5,9,0}.
        Dim allProjects() As Integer = New Integer() {0}
        Dim ownProjects() As Integer = New Integer() {0}
        ' The ID is compared in lower case. For projects, or for an ID not listed here,
        ' ViewAllPermission stays Nothing and the permission block below is skipped.
        Select Case templ.Datasource.InternalID.ToLower
            Case "projects"
                templ.Datasource.Params.FindParam("ProjectIDs").Value = PermissionService.GetAuthorizedProjectList(queryUser)
            Case "tasks"
                ViewAllPermission = "ViewAllTasks"
                ViewOwnPermission = "ViewOwnTasks"
            Case "bugs"
                ViewAllPermission = "ViewAllBugs"
                ViewOwnPermission = "ViewOwnBugs"
            Case "requests"
                ViewAllPermission = "ViewAllRequests"
                ViewOwnPermission = "ViewOwnRequests"
            Case "timeentries"
                ViewAllPermission = "ViewAllTimeEntries"
                ViewOwnPermission = "ViewOwnTimeEntries"
        End Select
        If Not ViewAllPermission Is Nothing Then
            For Each dr As DataRow In PermissionService.GetAllowedProjectsWithPermissions(queryUser).Tables(0).Rows
                Dim ps As PermissionSet = PermissionSet.FromXml(CStr(dr("Security")))
                ' A project that grants both permissions goes only into allProjects.
                If ps.GetPermission(ViewAllPermission) Then
                    ReDim Preserve allProjects(UBound(allProjects) + 1)
                    allProjects(UBound(allProjects)) = CInt(dr("ProjectID"))
                ElseIf Not ViewOwnPermission Is Nothing AndAlso ps.GetPermission(ViewOwnPermission) Then
                    ownProjects(UBound(ownProjects)) = CInt(dr("ProjectID"))
                    ReDim Preserve ownProjects(UBound(ownProjects) + 1)
                End If
            Next
            Dim param As ReportGenerator.Entities.DatasourceParam
            param = templ.Datasource.Params.FindParam("AllItemsProjectIDs")
            If Not param Is Nothing Then param.Value = allProjects
            param = templ.Datasource.Params.FindParam("OwnItemsProjectIDs")
            If Not param Is Nothing Then param.Value = ownProjects
            param = templ.Datasource.Params.FindParam("QueryUserID")
            If Not param Is Nothing Then param.Value = queryUser.UserID
        End If

        Return TemplateService.GetReportData(templ)
    End Function

End Class

#End If
