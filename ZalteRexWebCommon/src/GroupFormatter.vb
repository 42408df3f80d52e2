' Keeps a set of column indexes for a DataGrid in GroupFormatter and for an HtmlTable in
' TableFormatter. Each class answers through its default property whether a column index is in
' that set. Each constructor copies its ParamArray into arrCls and stores the grid or table.
' Neither class attaches an event handler.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls

'/ Groups Collums of the Datagrid in rows
Public Class GroupFormatter
    Private WithEvents _dg As DataGrid
    Private _previtem As DataGridItem
    Private arrCls() As Int32 = {}
    Private TotCInd As Integer
    '/ sets the reference to datagrid
    Public Sub New(ByRef aobjDg As DataGrid, ByVal ParamArray arrCols() As Int32)
        ' ReDim Preserve grows arrCls one slot per index, giving a copy in the same order,
        ' duplicates included.
        Dim i As Int32
        For i = LBound(arrCols) To UBound(arrCols)
            ReDim Preserve arrCls(i)
            arrCls(i) = arrCols(i)
        Next
        If arrCols.GetLength(0) = 0 Then ReDim arrCols(0)
        Me._dg = aobjDg
    End Sub


    ''' <summary>
    ''' Linear search; when no indexes were given, arrCls stays the empty array it starts as and
    ''' every column reads False.
    ''' </summary>
    Default Public ReadOnly Property IsGroupedCol(ByVal aiCol As Int32) As Boolean
        Get
            If Not arrCls Is Nothing Then
                Dim i As Int32
                For i = LBound(arrCls) To UBound(arrCls)
                    If arrCls(i) = aiCol Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property

    Private Class GridEntry
        Public NumberOfSpannedRows As Integer
        Public KeyValue As String
        Public TotalValue As Integer
    End Class

    Public Sub GroupGridItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim item As DataGridItem
        Dim j As Int32
        Dim TotalValue As Decimal
        Dim spanCol As String
    End Sub
End Class

''' <summary>
''' Same index set and lookup as GroupFormatter, but for an HtmlTable, so its row reference is an
''' HtmlTableRow.
''' </summary>
Public Class TableFormatter
    Private WithEvents _dg As System.Web.UI.HtmlControls.HtmlTable
    Private _previtem As System.Web.UI.HtmlControls.HtmlTableRow
    Private arrCls() As Int32 = {}
    Private TotCInd As Integer
    '/ sets the reference to datagrid
    Public Sub New(ByRef aobjDg As System.Web.UI.HtmlControls.HtmlTable, ByVal ParamArray arrCols() As Int32)
        Dim i As Int32
        For i = LBound(arrCols) To UBound(arrCols)
            ReDim Preserve arrCls(i)
            arrCls(i) = arrCols(i)
        Next
        If arrCols.GetLength(0) = 0 Then ReDim arrCols(0)
        Me._dg = aobjDg
    End Sub

    Default Public ReadOnly Property IsGroupedCol(ByVal aiCol As Int32) As Boolean
        Get
            If Not arrCls Is Nothing Then
                Dim i As Int32
                For i = LBound(arrCls) To UBound(arrCls)
                    If arrCls(i) = aiCol Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property

    Private Sub groupItems(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub groupGridItem(ByVal index As Integer)
        Dim item As System.Web.UI.HtmlControls.HtmlTableRow
        Dim j As Int32
        Dim TotalValue As Decimal
        Dim spanCol As String
    End Sub

End Class
