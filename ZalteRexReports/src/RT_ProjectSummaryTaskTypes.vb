''' <summary>
''' Groups report rows by project title, then task type, then user display name.
''' </summary>
Public Class RT_ProjectSummaryTaskTypes
  Inherits ReportTemplate

  Public Sub New(ByVal rds As ReportDataSource, ByVal grid As System.Web.UI.WebControls.DataGrid)
    MyBase.New(rds, grid)
    AddGroup("ProjectTitle")
    AddGroup("TaskType")
    AddGroup("UserDisplayName")
  End Sub
End Class
