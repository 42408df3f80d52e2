''' <summary>
''' Hides one fixed column on each item the DataGrid reports through ItemDataBound, which the
''' constructor hooks, and widens a neighbouring cell to cover the gap.
''' </summary>
Public Class CollumnHider
    Implements IFormatter
    Private _dg As System.Web.UI.WebControls.DataGrid


    Public Sub FormatObject(ByRef aObj As Object, ByRef aObjSrc As Object) Implements IFormatter.FormatObject

        ' does nothing.
    End Sub

    Public Sub Format(ByVal aiType As Integer, ByRef aObj As Object)
        ' does nothing.
    End Sub

    Private Sub IFormatter_FormatObject(ByVal aiType As Integer, ByRef aObj As Object) Implements IFormatter.FormatObject
        Me.Format(aiType, aObj)
    End Sub
    Private colToHide As Integer
    Public Sub New(ByRef aobjDg As System.Web.UI.WebControls.DataGrid, ByVal col_num As Integer)
        _dg = aobjDg
        colToHide = col_num
        AddHandler _dg.ItemDataBound, AddressOf Me.HideCollumn
    End Sub
    Private Sub HideCollumn(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim item As System.Web.UI.WebControls.DataGridItem
        item = e.Item
        ' Normally the left neighbour gets ColumnSpan 2, so hiding 3 widens cell 2; for column 1,
        ' shift -1 picks cell 2 instead.
        Dim shift As Integer = 1
        If colToHide = 1 Then
            shift = -1
        End If
        item.Cells(colToHide).Visible = False
        item.Cells(colToHide - shift).ColumnSpan = 2
    End Sub
End Class
