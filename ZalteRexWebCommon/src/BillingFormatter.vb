' Formats a billing DataGrid through its ItemDataBound event, which SetGrid hooks so that
' MakeColor runs for each bound item. MakeColor acts only on the footer, when every data row
' already exists. It writes the grand total into the footer's last cell. It then merges runs of
' empty cells into the filled cell to their left with SpanFirstCell, which it shares among the
' footer, the data rows and the rows after the first row ending in &nbsp;. Format, reached through
' IFormatter, separately paints one row's background from a numeric code.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls

Public Class BillingFormatter
    Implements IFormatter

    Private _dg As DataGrid
    Private isPrintRep As Boolean
    Private iTotal As Decimal
    Private iFullItemsCount As Integer
    ''' <summary>
    ''' Composite format for the footer total: N gives grouped digits with the culture's default
    ''' decimals, e.g. 1234.5 becomes 1,234.50 under en-US.
    ''' </summary>
    Private moneyFormat As String = "{0:N}"
    Public Sub New(Optional ByVal printRep As Boolean = False)
        isPrintRep = printRep
        _dg = Nothing
    End Sub

    ''' <summary>
    ''' Detaches MakeColor from any previous grid before attaching it here, so one formatter paints
    ''' one grid and never handles it twice. FIC is the index of the first data row whose empty
    ''' cells get merged.
    ''' </summary>
    Public Sub SetGrid(ByRef aobjDg As DataGrid, ByVal total As Decimal, ByVal FIC As Integer)
        If Not _dg Is Nothing Then RemoveHandler _dg.ItemDataBound, AddressOf Me.MakeColor
        _dg = aobjDg
        iTotal = total
        iFullItemsCount = FIC
        AddHandler _dg.ItemDataBound, AddressOf Me.MakeColor
    End Sub

    ''' <summary>
    ''' Exposed as Object but holds a Boolean; the setter uses CType, so a value that can't become
    ''' Boolean throws.
    ''' </summary>
    Public Property IsPrint() As Object

        Get
            Return isPrintRep
        End Get
        Set(ByVal Value As Object)
            isPrintRep = CType(Value, Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Codes 2 to 6 each pick one background color and other codes change nothing; a color can only
    ''' be set when aObj is a DataGridItem.
    ''' </summary>
    Public Sub Format(ByVal aiType As Integer, ByRef aObj As Object)
        Dim relatedItem As DataGridItem
        If TypeOf aObj Is DataGridItem Then
            relatedItem = CType(aObj, DataGridItem)
        End If
        Select Case aiType
            Case 2 'FullItem
                relatedItem.BackColor = Drawing.Color.White
            Case 3 'FullAlt
                relatedItem.BackColor = Drawing.Color.AliceBlue
            Case 4
                relatedItem.BackColor = Drawing.Color.LightGreen
            Case 5
                relatedItem.BackColor = Drawing.Color.Cornsilk
            Case 6
                relatedItem.BackColor = Drawing.Color.Honeydew
        End Select
    End Sub

    Private Sub MakeColor(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        Dim i As Integer
        Dim itm As DataGridItem
        Dim FlagColor As Integer = 0
        itm = e.Item
        Dim altitmColor As Drawing.Color
        If isPrintRep Then
            altitmColor = Drawing.Color.FromArgb(&HAA, &HAA, &HAA)
        End If
        ' Footer binding comes after all data rows, so Items is complete here; an empty grid gets
        ' no total.
        If itm.ItemType = ListItemType.Footer And Me._dg.Items.Count > 0 Then
            itm.Cells(itm.Cells.Count - 1).Text = String.Format(moneyFormat, iTotal)
            If isPrintRep Then
                ' paint differently
            Else
                ' just paint right allign the items
            End If
            Me.SpanFirstCell(itm, True)

            ' Rows from index iFullItemsCount on get their empty runs spanned without right
            ' alignment. The first row whose last cell is &nbsp; ends the loop.
            For i = 0 To _dg.Items.Count - 1
                itm = Me._dg.Items(i)
                FlagColor = (FlagColor + 1) Mod 2

                If i >= iFullItemsCount Then
                    Me.SpanFirstCell(itm, False)
                End If
                ' Exit For leaves i on this row; a loop that runs out leaves i equal to
                ' Items.Count, which the check after the loop relies on.
                If itm.Cells(itm.Cells.Count - 1).Text = "&nbsp;" Then Exit For ' this is the last element
            Next
            ' With no &nbsp; row, stop here. Otherwise that row becomes one cell across the
            ' full width, and each row after it is spanned and right aligned.
            If i >= Me._dg.Items.Count Then Return
            ' add the footer classicly. But before that, offset the items.
            itm.Cells(0).ColumnSpan = itm.Cells.Count
            Dim j As Integer
            For j = 1 To itm.Cells.Count - 1
                itm.Cells(j).Visible = False
            Next

            For i = i + 1 To Me._dg.Items.Count - 1
                itm = Me._dg.Items(i)
                FlagColor = (FlagColor + 1) Mod 2
                ' span the first column
                Me.SpanFirstCell(itm, True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Merges the first run of blank cells, or cells in hidden columns, after column 0 into the
    ''' filled cell before it. i stops at the first such cell and j at the next filled visible one.
    ''' Example: visible A, B, blank, &amp;nbsp;, 5 give i = 2 and j = 4, so B spans 3 and cells 2
    ''' and 3 are hidden. Each hidden column in the run takes one off the span. With no blank cell,
    ''' i = j = Count and only span 1 is set.
    ''' </summary>
    Private Sub SpanFirstCell(ByRef ditm As DataGridItem, Optional ByVal RightAllign As Boolean = True)
        ' An exception ends the method quietly and keeps whatever spans and visibility were
        ' already set.
        Try
            Dim i, j As Integer
            i = 1
            Do While i < ditm.Cells.Count AndAlso (CType(ditm.Parent.Parent, DataGrid)).Columns(i).Visible AndAlso ditm.Cells(i).Text.Trim <> "" AndAlso ditm.Cells(i).Text <> "&nbsp;"
                i += 1
            Loop
            j = i
            Do While j < ditm.Cells.Count AndAlso (ditm.Cells(j).Text.Trim = "" OrElse ditm.Cells(j).Text = "&nbsp;" OrElse Not (CType(ditm.Parent.Parent, DataGrid)).Columns(j).Visible)
                j += 1
            Loop
            If RightAllign Then CType(ditm.Cells(i - 1), System.Web.UI.WebControls.TableCell).HorizontalAlign = HorizontalAlign.Right
            With CType(ditm.Cells(i - 1), System.Web.UI.WebControls.TableCell)
                .ColumnSpan = j - i + 1
            End With
            Dim k As Integer
            For k = i To j - 1
                CType(ditm.Cells(k), System.Web.UI.Control).Visible = False
                If Not (CType(ditm.Parent.Parent, DataGrid)).Columns(k).Visible Then ditm.Cells(i - 1).ColumnSpan -= 1
            Next
        Catch
        End Try
    End Sub

    Public Sub FormatObject(ByRef aObj As Object, ByRef aObjSrc As Object) Implements IFormatter.FormatObject

    End Sub

    Private Sub IFormatter_FormatObject(ByVal aiType As Integer, ByRef aObj As Object) Implements IFormatter.FormatObject
        Me.Format(aiType, aObj)
    End Sub
End Class
