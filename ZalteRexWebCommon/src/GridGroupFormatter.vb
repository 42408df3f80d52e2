' Merges equal consecutive values in chosen DataGrid columns into one tall cell, sets alternating
' CSS classes, and can write per-group sums when the footer binds. A constructor stores the column
' indexes and attaches GroupGridItem to ItemDataBound. Each data row is compared with the one
' before it through _previtem, and the per-column flags carry the class alternation from row to
' row. TakeCols must be called before binding for totals to appear. Print reports get none of
' this.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls

''' <summary>
''' Groups Collums of the Datagrid in rows
''' </summary>
Public Class GridGroupFormatter
    Private WithEvents _dg As DataGrid
    Private _previtem As DataGridItem
    ''' <summary>
    ''' Indexes of grouped columns; starts empty, so IsGroupedCol is False for every column until a
    ''' constructor fills it.
    ''' </summary>
    Private arrCls() As Int32 = {}
    Private GrBy, SumBy, TotCInd As Integer
    Private isMakeTotal As Boolean = False
    Private isMakeGreen As Boolean = True
    Private isPrintRep As Boolean = False
    ''' <summary>
    ''' One toggle per grid column, kept across rows, that chooses between list-item and
    ''' list-alt-item; sized on the first data row.
    ''' </summary>
    Protected flags() As Boolean
    Private _altitem As Boolean

    '/ sets the reference to datagrid
    Public Sub New(ByRef aobjDg As DataGrid, ByVal ParamArray arrCols() As Int32)
        Dim i As Int32
        For i = LBound(arrCols) To UBound(arrCols)
            ReDim Preserve arrCls(i)
            arrCls(i) = arrCols(i)
        Next
        Me._dg = aobjDg
        AddHandler Me._dg.ItemDataBound, AddressOf Me.GroupGridItem
    End Sub

    ' sets the reference to datagrid
    ' Makes Green
    Public Sub New(ByVal isGreen As Boolean, ByRef aobjDg As DataGrid, ByVal ParamArray arrCols() As Int32)
        Dim i As Int32
        For i = LBound(arrCols) To UBound(arrCols)
            ReDim Preserve arrCls(i)
            arrCls(i) = arrCols(i)
        Next
        Me._dg = aobjDg
        isMakeGreen = isGreen
        AddHandler Me._dg.ItemDataBound, AddressOf Me.GroupGridItem
    End Sub

    ' sets the reference to datagrid
    ' Makes Green
    ' Identifie PrintRep
    Public Sub New(ByVal isGreen As Boolean, ByVal isPrint As Boolean, ByRef aobjDg As DataGrid, ByVal ParamArray arrCols() As Int32)
        Dim i As Int32
        For i = LBound(arrCols) To UBound(arrCols)
            ReDim Preserve arrCls(i)
            arrCls(i) = arrCols(i)
        Next
        Me._dg = aobjDg
        isPrintRep = isPrint
        isMakeGreen = isGreen
        AddHandler Me._dg.ItemDataBound, AddressOf Me.GroupGridItem
    End Sub

    ''' <summary>
    ''' TotalCol is always stored, but the group and sum columns keep their old values when isTotal
    ''' is False.
    ''' </summary>
    Public Sub TakeCols(ByVal isTotal As Boolean, ByVal GroupCol As Integer, ByVal SumCol As Integer, ByVal TotalCol As Integer)
        If isTotal Then
            GrBy = GroupCol
            SumBy = SumCol
        End If
        isMakeTotal = isTotal
        TotCInd = TotalCol
    End Sub

    Default Public ReadOnly Property IsGroupedCol(ByVal aiCol As Int32) As Boolean
        Get
            Dim i As Int32
            For i = LBound(arrCls) To UBound(arrCls)
                If arrCls(i) = aiCol Then Return True
            Next
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Comparison key: the trimmed text, or for a cell without text the NavigateUrl of the first
    ''' child whose type is exactly HyperLink and whose URL isn't blank. An empty result means there
    ''' is nothing to compare.
    ''' </summary>
    Private Function getCompareText(ByVal item As TableCell) As String
        getCompareText = String.Empty
        If item.Text.Trim <> "" Then
            getCompareText = item.Text.Trim
        Else
            Dim cntrl As System.Web.UI.Control
            For Each cntrl In item.Controls
                If cntrl.GetType.Equals(GetType(HyperLink)) Then
                    If CType(cntrl, HyperLink).NavigateUrl.Trim <> "" Then
                        getCompareText = CType(cntrl, HyperLink).NavigateUrl
                        Exit For
                    End If
                End If
            Next
        End If
    End Function

    Private Sub GroupGridItem(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        If isPrintRep Then Return
        Dim i As Int32
        Dim j As Int32
        Dim isSpanned As Boolean = False
        Dim datacell As TableCell
        Dim item, dgi As DataGridItem
        Dim thiscell As New TableCell
        Me._dg.Visible = True
        ' check to see if the datagrid itemtype is row or an alternate row
        item = e.Item
        If item.Visible Then _altitem = Not _altitem
        ' set spanned to false
        isSpanned = False
        If (item.ItemType = ListItemType.AlternatingItem Or item.ItemType = ListItemType.Item) And item.Visible Then
            ' Each cell starts at RowSpan 1, so later matching rows grow it by exactly one per
            ' merged row.
            For Each datacell In CType(item, TableRow).Cells
                ' first make each cell rowspan=1
                datacell.RowSpan = 1
            Next
            ' Check if collums values are the same; if so, change that value and remove one.
            If Not _previtem Is Nothing Then
                For j = 0 To CType(item, TableRow).Cells.Count - 1
                    If Me.IsGroupedCol(j) Then
                        datacell = CType(item, TableRow).Cells(j)
                        datacell.Visible = True
                        Dim itm As DataGridItem = _previtem
                        With datacell.Text
                            ' Blank and &nbsp; keys never merge, so empty cells stay apart.
                            If getCompareText(datacell) = getCompareText(CType(itm, TableRow).Cells(j)) And Not getCompareText(datacell) = "" And Not getCompareText(datacell) = "&nbsp;" Then
                                ' set cell rowspan += 1
                                For i = item.ItemIndex To 0 Step -1
                                    If i - 1 < 0 Then Exit For
                                    dgi = Me._dg.Items.Item(i - 1)
                                    If Not dgi Is item Then
                                        If getCompareText(CType(dgi, TableRow).Cells(j)) = getCompareText(datacell) And CType(dgi, TableRow).Cells(j).Visible Then
                                            CType(dgi, TableRow).Cells(j).RowSpan += 1
                                            datacell.Visible = False
                                            Exit For
                                        End If
                                    End If
                                Next i
                            End If
                        End With
                        itm = Nothing
                    End If
                Next
                ' This row becomes the comparison row for the next data row.
                _previtem = item
            Else
                _previtem = item
            End If
            If (flags Is Nothing) Then ReDim flags(_dg.Columns.Count - 1)
            For j = 0 To _dg.Columns.Count - 1
                item = e.Item
                If CType(item, TableRow).Cells(j).Visible Then
                    ' The last column, when isMakeGreen is set, strictly alternates classes. In
                    ' other columns a filled cell is always list-item and blank cells alternate,
                    ' and every shown cell flips the flag. Example: filled, blank, blank give
                    ' list-item, list-alt-item, list-item. Merged, hidden cells neither get a
                    ' class nor flip.
                    If Not (j = _dg.Columns.Count - 1 And Me.isMakeGreen) Then
                        ' join cell, coloring
                        If Not getCompareText(CType(item, TableRow).Cells(j)) = "" And Not getCompareText(CType(item, TableRow).Cells(j)) = "&nbsp;" Then
                            CType(item, TableRow).Cells(j).CssClass = "list-item"
                            flags(j) = Not flags(j)
                        Else
                            If flags(j) Then
                                CType(item, TableRow).Cells(j).CssClass = "list-alt-item"
                                flags(j) = Not flags(j)
                            Else : CType(item, TableRow).Cells(j).CssClass = "list-item"
                                flags(j) = Not flags(j)
                            End If
                        End If
                    Else ' should be
                        If flags(j) Then
                            CType(item, TableRow).Cells(j).CssClass = "list-alt-item"
                            flags(j) = Not flags(j)
                        Else : CType(item, TableRow).Cells(j).CssClass = "list-item"
                            flags(j) = Not flags(j)
                        End If
                    End If
                End If
            Next j
        End If
        If isMakeTotal Then
            ' Keeps a running sum of SumBy over each run of equal GrBy text and writes it into
            ' TotCInd of the run's last row. The final row is also painted green. Example: keys A,
            ' A, B with values 2, 3, 4 put 5 in row 1 and 4 in row 2.
            If item.ItemType = ListItemType.Footer And Me._dg.Items.Count > 0 Then
                Dim prev_val As Decimal = 0
                Dim prev_key As String = ""
                Dim curItm As DataGridItem
                For Each curItm In Me._dg.Items
                    ' prev_key is empty before the first row or after a row with empty group text;
                    ' either way this row starts a new run and no total is written for the one
                    ' before it.
                    If prev_key = "" Then
                        prev_key = curItm.Cells(GrBy).Text
                        ' CDec needs a number in the current culture; text such as &nbsp; throws.
                        prev_val = CDec(curItm.Cells(SumBy).Text.Trim)
                    Else
                        If prev_key <> curItm.Cells(GrBy).Text Then
                            Me._dg.Items(curItm.ItemIndex - 1).Cells(TotCInd).Text = CStr(prev_val)
                            prev_key = curItm.Cells(GrBy).Text
                            prev_val = CDec(curItm.Cells(SumBy).Text.Trim)
                        ElseIf prev_key = curItm.Cells(GrBy).Text Then
                            prev_val += CDec(curItm.Cells(SumBy).Text.Trim)
                        End If
                    End If
                    If curItm.ItemIndex = Me._dg.Items.Count - 1 Then
                        curItm.Cells(TotCInd).Text = CStr(prev_val)
                        curItm.Cells(TotCInd).BackColor = Drawing.Color.FromArgb(99, 204, 99)
                    End If
                Next
            End If
        End If
    End Sub

    Private Class GridEntry
        Public NumberOfSpannedRows As Integer
        Public KeyValue As String
        Public TotalValue As Integer
    End Class
End Class
