Imports System.Web.UI.WebControls

''' <summary>
''' Sets up a ReportTemplate with the given data source and grid, then adds two grouping columns in
''' nesting order.
''' </summary>
Public Class RT_ProjectSummary
  Inherits ReportTemplate

  Public Sub New(ByVal rds As ReportDataSource, ByVal grid As DataGrid)
    MyBase.New(rds, grid)
    ' Groups by user, then project.
    AddGroup("UserDisplayName")
    AddGroup("ProjectTitle")
  End Sub
End Class
