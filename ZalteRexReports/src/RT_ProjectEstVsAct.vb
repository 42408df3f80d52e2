' Grid template that shades every cell of a data row whose time on task exceeds its estimate: pink
' in Normal mode, dark gray in any other mode.
Imports System.Web.UI.WebControls

Public Class RT_ProjectEstVsAct
  Inherits ReportTemplate

  Public Sub New(ByVal rds As ReportDataSource, ByVal grid As DataGrid)
    MyBase.New(rds, grid)
  End Sub

  Private Sub ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles MyBase.GridItemDataBound
    If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then
      Dim dv As DataRowView = CType(e.Item.DataItem, DataRowView)
      ' Header and footer rows, and rows where either value is DBNull, are left alone. TimeOnTask
      ' 12 against EstDuration 10 shades the row; 10 against 10 does not.
      If Not IsDBNull(dv("TimeOnTask")) And Not IsDBNull(dv("EstDuration")) Then
        If dv("TimeOnTask") > dv("EstDuration") Then
          Dim i As Integer
          For i = 0 To CType(e.Item, TableRow).Cells.Count - 1
            CType(e.Item, TableRow).Cells(i).BackColor = IIf(Mode = ReportTemplate.ModeEnum.Normal, Drawing.Color.Pink, Drawing.Color.DarkGray)
          Next
        End If
      End If
    End If
  End Sub

  Protected Overrides Sub DataBound()
    MyBase.DataBound()
  End Sub
End Class
