Imports System.Web.UI.WebControls
Imports ZalteRex.Common
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem

''' <summary>
'''		Summary of GanttRep.
''' </summary>
'''<preliminary/>

Public Class GanttRep
    Inherits LocalizedPage


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            BindTime()
            BindProjects()
            ' Built after binding, so the first render uses the current month, the Gantt type
            ' (1) and the first list item, "All Projects" with value 0.
            chart.ImageUrl = "GanttRepImage.aspx?type=1&dFrom=" & fromDate.Date & "&dTo=" & toDate.Date & "&projID=" & listProject.SelectedValue
        End If
        ' ChangeType gets 0 for the Gantt chart and 1 for activity by user.
        rbGanttChart.Attributes.Add("onclick", "ChangeType(0)")
        rbActivityByUser.Attributes.Add("onclick", "ChangeType(1)")
    End Sub

    Private Sub Page_PreRender1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
    End Sub

    'function that binds the date time compontents
    Protected Sub BindTime()
        ' Spans the whole current month. On day 15 of a 30-day month the range is day 1 to day
        ' 30, and AddMonths(1).AddDays(-1) also lands on the last day of February.
        Dim d As Date = New Date(Now().Year, Now().Month, 1)
        fromDate.Date = d
        toDate.Date = d.AddMonths(1).AddDays(-1)
    End Sub

    'function that binds the projects list
    Protected Sub BindProjects()
        ' Only projects the current user may see in a Gantt report are listed.
        Dim projects As ProjectCollection = PermissionService.GetProjectsForReport(CurrentUser, ReportTypeEnum.ProjectReport)

        listProject.Items.Add(New ListItem("All Projects", 0))

        For Each proj As Project In projects
            listProject.Items.Add(New ListItem(proj.Name, proj.ProjectID))
        Next proj
    End Sub

    Protected Sub ButtonRefresh_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles buttonRefresh.Click
        Dim aux As String

        ' The calendar dates are strings. If either is empty, both reset to the current month.
        If fromDate.Date <> "" And toDate.Date <> "" Then
            ' Swapped so the range always runs from the earlier date to the later one.
            If Date.Parse(fromDate.Date) > Date.Parse(toDate.Date) Then
                aux = toDate.Date
                toDate.Date = fromDate.Date
                fromDate.Date = aux
            End If
        Else
            BindTime()
        End If
        ' Type 3 requests activity by user. If neither button is checked, the previous image
        ' URL stays.
        If rbGanttChart.Checked Then
            chart.ImageUrl = "GanttRepImage.aspx?type=1&dFrom=" & fromDate.Date & "&dTo=" & toDate.Date & "&projID=" & listProject.SelectedValue
        ElseIf rbActivityByUser.Checked Then
            chart.ImageUrl = "GanttRepImage.aspx?type=3&dFrom=" & fromDate.Date & "&dTo=" & toDate.Date & "&projID=" & listProject.SelectedValue
        End If
    End Sub


End Class
