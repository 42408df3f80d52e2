' Binds a report data source to an ASP.NET DataGrid. Bind fetches the data view and optionally
' merges columns, then sorts by the grouping fields and writes per-group aggregates into each
' field's result column. It then builds one grid column per field description with footer totals,
' sets up the group formatter and finally data-binds. Groups must be added through AddGroup before
' Bind, since Bind reads them. Subclasses adjust columns through createColumn and
' processColumnRender, and hook in after sorting and after binding through DataGot and DataBound.
' ReportsHelper adds shared checks for empty grids.
Imports System.Drawing.ColorTranslator
Imports ZalteRex.Common

Public Class ReportTemplate
    Public Enum ModeEnum
        Normal
        PrinterFriendly
    End Enum

    ''' <summary>
    ''' Relayed from the grid's ItemDataBound through DataGridItemEventHandler, which Bind attaches.
    ''' </summary>
    Public Event GridItemDataBound As System.Web.UI.WebControls.DataGridItemEventHandler

    Protected WithEvents _grid As System.Web.UI.WebControls.DataGrid
    Protected _rds As ReportDataSource
    ''' <summary>
    ''' Grouping definitions in the order added; all of them supply sort fields, but only the first
    ''' drives group aggregates.
    ''' </summary>
    Private _groups As New RTGroupCollection
    Protected _mode As ModeEnum = ModeEnum.Normal
    Protected _formatter As ZalteRex.Common.GridGroupFormatter
    Private _needFormating As Boolean = False
    ''' <summary>
    ''' The view being bound; MergeColumn may replace the data source's view with a view over a
    ''' merged table.
    ''' </summary>
    Protected dview As DataView
    ''' <summary>
    ''' Column names passed to StringFormatter when columns are merged.
    ''' </summary>
    Private _needGroupByNames As String() = New String() {"assign", "manager"}
    Private _needCustomFormating As Boolean = True

    Public Sub New(ByVal rds As ReportDataSource)
        _rds = rds
    End Sub

    Public Sub New(ByVal rds As ReportDataSource, ByVal grid As System.Web.UI.WebControls.DataGrid)
        MyClass.New(rds)
        _grid = grid
    End Sub

    Protected ReadOnly Property Groups() As RTGroupCollection
        Get
            Return _groups
        End Get
    End Property

    ''' <summary>
    ''' Creates a group over the named fields of this data source, appends it and returns it to the
    ''' caller.
    ''' </summary>
    Public Function AddGroup(ByVal ParamArray groupFieldNames() As String) As RTGroup
        Dim group As New RTGroup(_rds, groupFieldNames)
        _groups.Add(group)
        Return group
    End Function

    Public Property Mode() As ModeEnum
        Get
            Return _mode
        End Get
        Set(ByVal Value As ModeEnum)
            _mode = Value
        End Set
    End Property

    Public Property NeedFormating() As Boolean
        Get
            Return _needFormating
        End Get
        Set(ByVal Value As Boolean)
            _needFormating = Value
        End Set
    End Property

    Protected Sub DataGridItemEventHandler(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)
        RaiseEvent GridItemDataBound(sender, e)
    End Sub

    ''' <summary>
    ''' The default column is a BoundColumn on the field name with the field's format string. Bind
    ''' sets the header text, CSS classes and width afterwards, whatever column an override returns.
    ''' </summary>
    Protected Overridable Function createColumn(ByVal fieldDesc As RDSFieldDescription) As System.Web.UI.WebControls.DataGridColumn
        Dim boundCol As New System.Web.UI.WebControls.BoundColumn
        With boundCol
            .DataFormatString = fieldDesc.FormatString
            .DataField = fieldDesc.FieldName
        End With
        Return boundCol
    End Function

    ''' <summary>
    ''' Joins a sort clause onto an existing one with a comma. With "Date DESC" already set, adding
    ''' "Region ASC" gives "Date DESC,Region ASC".
    ''' </summary>
    Private Sub appendSort(ByRef destSortString As String, ByVal srcSort As String)
        If destSortString = "" Then
            destSortString = srcSort
        Else
            destSortString = destSortString + "," + srcSort
        End If
    End Sub

    Public Property NeedCustomFormating() As Boolean
        Get
            Return _needCustomFormating
        End Get
        Set(ByVal Value As Boolean)
            _needCustomFormating = Value
        End Set
    End Property

    Public Overridable Sub Bind(Optional ByVal useFormatters As Boolean = True)
        dview = _rds.GetData

        MergeColumn()

        _grid.DataSource = dview
        ' Prefix for every CSS class, for example "report-header" in normal mode and
        ' "report-print-header" in printer-friendly mode.
        Dim css As String = IIf(Mode = ModeEnum.Normal, "report-", "report-print-")
        _grid.Columns.Clear()
        _grid.Width = System.Web.UI.WebControls.Unit.Percentage(100)
        _grid.CssClass = css + "report"

        _grid.AutoGenerateColumns = False
        _grid.EnableViewState = False
        _grid.ShowFooter = True
        _grid.ShowHeader = True

        _grid.HeaderStyle.CssClass = css + "header"
        _grid.FooterStyle.CssClass = css + "footer"
        _grid.ItemStyle.CssClass = css + "item"
        _grid.AlternatingItemStyle.CssClass = css + "altitem"

        ' An empty view gets a single template column whose header shows the data source's no-data
        ' message. The footer is hidden and the grid takes the header's CSS class. No groups,
        ' totals or formatter are set up.
        If dview.Count = 0 Then
            _grid.Width = System.Web.UI.WebControls.Unit.Percentage(100)
            Dim noDataColumn As New System.Web.UI.WebControls.TemplateColumn
            With noDataColumn
                .HeaderText = _rds.NoDataMessage
                .HeaderStyle.CssClass = css + "nodataheader"
                _grid.Columns.Add(noDataColumn)
                _grid.AutoGenerateColumns = False
                _grid.EnableViewState = False
                Me._grid.ShowFooter = False
                Me._grid.ShowHeader = True
                _grid.HeaderStyle.CssClass = .HeaderStyle.CssClass
                _grid.CssClass = .HeaderStyle.CssClass
            End With
        Else
            ' Every group field in group order, each ascending. Groups on Region and then Manager
            ' give "Region ASC, Manager ASC", added after any existing sort so that rows of one
            ' group sit together before totals are computed.
            Dim Sort As String = ""
            For Each rgrp As RTGroup In Groups
                For Each fld As RDSFieldDescription In rgrp.GroupFields
                    If Sort = "" Then
                        Sort = fld.FieldName + " ASC"
                    Else
                        Sort = Sort + ", " + fld.FieldName + " ASC"
                    End If
                Next
            Next
            appendSort(dview.Sort, Sort)
            Me.CalculateGroupValues()
            DataGot()

            Dim column As System.Web.UI.WebControls.DataGridColumn
            ' Indexes of grid columns whose field is group formatted, collected only when
            ' useFormatters is set.
            Dim nFmtColsIdx As Integer() = New Integer() {}

            For Each fieldDesc As RDSFieldDescription In _rds.FieldDescs
                column = createColumn(fieldDesc)
                column.HeaderText = fieldDesc.DisplayName
                column.HeaderStyle.CssClass = css + "header"
                column.ItemStyle.CssClass = css + "item"
                column.FooterStyle.CssClass = css + "footer"

                ' A negative width keeps the column but hides it; otherwise the width is a
                ' percentage of the grid.
                If fieldDesc.Width < 0 Then
                    column.Visible = False
                Else
                    column.HeaderStyle.Width = System.Web.UI.WebControls.Unit.Percentage(fieldDesc.Width)
                End If
                _grid.Columns.Add(column)

                If useFormatters Then
                    For Each grp As RTGroup In _groups
                        For Each fld As RDSFieldDescription In grp.GroupFields
                            If fld Is fieldDesc Then
                                fieldDesc.GroupFormatted = fld.GroupFormatted
                            End If
                        Next
                    Next
                    If fieldDesc.GroupFormatted Then
                        ' The column just added is the last one; the IndexOf check keeps its index
                        ' from being listed twice.
                        If Array.IndexOf(nFmtColsIdx, _grid.Columns.Count - 1) < 0 Then
                            ReDim Preserve nFmtColsIdx(UBound(nFmtColsIdx) + 1)
                            nFmtColsIdx(UBound(nFmtColsIdx)) = _grid.Columns.Count - 1
                        End If
                    End If
                End If

            Next

            ' Set when processColumnRender returns True for any column, which happens for fields
            ' with an AggResultField. The flag is passed to the formatter. A ReportsException from
            ' a column is ignored, and that column keeps what Bind gave it.
            Dim noCSSapplied As Boolean = False
            For Each templCol As System.Web.UI.WebControls.DataGridColumn In _grid.Columns
                Try
                    If processColumnRender(templCol) Then
                        noCSSapplied = True
                    End If
                Catch ex As ReportsException

                End Try
            Next
            ' The formatter gets the group-formatted column indexes only when NeedFormating is
            ' set; otherwise it gets an empty list.
            If useFormatters Then
                If NeedFormating Then
                    _formatter = New ZalteRex.Common.GridGroupFormatter(noCSSapplied, _mode = ModeEnum.PrinterFriendly, _grid, nFmtColsIdx)
                Else
                    _formatter = New ZalteRex.Common.GridGroupFormatter(noCSSapplied, _mode = ModeEnum.PrinterFriendly, _grid, New Integer() {})
                End If
            End If
        End If
        ' Removing before adding keeps a single subscription when Bind runs again on the same
        ' template.
        RemoveHandler _grid.ItemDataBound, AddressOf Me.DataGridItemEventHandler
        AddHandler _grid.ItemDataBound, AddressOf Me.DataGridItemEventHandler
        _grid.DataBind()
        Me.DataBound()
    End Sub

    Protected Sub MergeColumn()
        ' Skipped when NeedCustomFormating is False, which is not its default. A Nothing result
        ' from MergeColumns keeps the current view.
        If NeedCustomFormating Then
            Dim strFrm As New StringFormatter(dview.Table, _needGroupByNames)
            Dim dt As DataTable = strFrm.MergeColumns()
            If dt Is Nothing Then Exit Sub
            dview = dt.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' Looks up the field description by the column's DataField. For a field without an
    ''' AggResultField, the footer shows the total of its default aggregation over the whole view,
    ''' with the "totals" class. An aggregation of None yields DBNull and leaves the footer blank.
    ''' Returns True only for a field with an AggResultField, which gets no footer.
    ''' </summary>
    Protected Overridable Function processColumnRender(ByVal dcol As System.Web.UI.WebControls.DataGridColumn) As Boolean
        'Return True if Default CSS should be applied.

        Dim col As System.Web.UI.WebControls.BoundColumn
        col = dcol
        Dim css As String = IIf(Mode = ModeEnum.Normal, "report-", "report-print-")

        Dim dcoldesc As RDSFieldDescription = _rds.FieldDescByName(col.DataField)
        If dcoldesc.AggResultField Is Nothing Then
            Dim totals As Object = Me.GetFieldTotals(dcoldesc.DefaultAggregationType, dcoldesc)
            If IsDBNull(totals) = False Then
                col.FooterText = CStr(totals)
                col.FooterStyle.CssClass = css + "totals"
            End If
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Formats a value as a DataView filter literal. Int32 is written as is and DateTime as
    ''' #month/day/year h:m:s#. Anything else goes in single quotes with embedded quotes doubled, so
    ''' O'Neil becomes 'O''Neil'.
    ''' </summary>
    Protected Function GetStringValue(ByVal val As Object) As String
        Select Case val.GetType.Name.ToLower
            Case "int32"
                Return val.ToString
            Case "datetime"
                With CDate(val)
                    Return "#" & .Month & "/" & .Day.ToString & "/" & .Year.ToString & " " & .Hour & ":" & .Minute & ":" & .Second & "#"
                End With
            Case Else
                Return "'" & val.ToString.Replace("'", "''") & "'" 'replaced string value is very-very dependent on back-end DB Server
        End Select
    End Function

    ''' <summary>
    ''' Fills AggResultField columns with totals for each key of the first group. Each pass clears
    ''' the filter and looks for a row whose result field is DBNull for a field the group
    ''' aggregates. That row's group key values become a RowFilter, and totals over the filtered
    ''' rows are written into the last row of the group, with String.Empty in the others. Then a new
    ''' pass starts. The loop ends when a full pass finds no such row, leaving the filter cleared.
    ''' </summary>
    Protected Sub CalculateGroupValues()
        If _groups.Count = 0 Then Exit Sub

        Dim outerGroup As RTGroup = Groups(0)
        Do
            dview.RowFilter = ""
            'find this group. Find last item
            Dim groupCalculated As Boolean = True

            For Each row As DataRowView In dview
                Dim canBeCalculated As Boolean = True
                For Each fd As RDSFieldDescription In _rds.FieldDescs
                    If fd.AggResultField Is Nothing = False And outerGroup(fd.FieldName) <> RDSFieldDescription.AggregationTypeEnum.None Then
                        If IsDBNull(row.Item(fd.AggResultField.FieldName)) Then
                            canBeCalculated = False
                            Exit For
                        End If
                    End If
                Next
                If Not canBeCalculated Then
                    ' Grouping on Region and Manager, a row with Region "East" and a null Manager
                    ' gives (Region = 'East') AND (Manager IS NULL).
                    Dim filter As String = ""
                    For Each fd As RDSFieldDescription In outerGroup.GroupFields
                        Dim nf As String
                        If IsDBNull(row.Item(fd.FieldName)) Then
                            nf = "(" + fd.FieldName + " IS NULL)"
                        Else
                            nf = "(" + fd.FieldName + " = " + GetStringValue(row.Item(fd.FieldName)) + ")"
                        End If
                        If filter = "" Then
                            filter = nf
                        Else
                            filter = filter + " AND " + nf
                        End If
                    Next
                    dview.RowFilter = filter

                    'Calculate
                    For Each fd As RDSFieldDescription In _rds.FieldDescs
                        Dim aggType As RDSFieldDescription.AggregationTypeEnum = outerGroup(fd.FieldName)
                        If aggType <> RDSFieldDescription.AggregationTypeEnum.None And fd.AggResultField Is Nothing = False Then
                            Dim groupTotals As Decimal = GetFieldTotals(aggType, fd)

                            ' Only the last row of the filtered view gets the total. With Region A
                            ' rows of Amount 10 and 5 and one Region B row of 7, summed into
                            ' AmountTotal, the A rows get "" and 15 and the B row gets 7.
                            For i As Integer = 0 To dview.Count - 1
                                Dim drv As DataRowView = dview(i)
                                If i = dview.Count - 1 Then
                                    drv.Item(fd.AggResultField.FieldName) = groupTotals
                                Else
                                    drv.Item(fd.AggResultField.FieldName) = System.String.Empty
                                End If
                            Next
                        End If
                    Next
                    groupCalculated = False
                    Exit For
                End If
            Next
            If groupCalculated Then
                Exit Do
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Works over the view as it is currently filtered, so inside CalculateGroupValues it covers
    ''' one group only. Count counts rows. Sum converts each value to Decimal and skips any value
    ''' that fails, such as DBNull, so 10, DBNull and 5 give 15. None returns DBNull rather than 0.
    ''' </summary>
    Private Function GetFieldTotals(ByVal aggType As RDSFieldDescription.AggregationTypeEnum, ByVal fd As RDSFieldDescription) As Object
        If aggType = RDSFieldDescription.AggregationTypeEnum.None Then Return DBNull.Value
        Dim totals As Decimal = 0
        For Each dv As DataRowView In dview
            Select Case aggType
                Case RDSFieldDescription.AggregationTypeEnum.Count
                    totals = totals + 1
                Case RDSFieldDescription.AggregationTypeEnum.Sum
                    Try
                        totals = totals + Convert.ToDecimal(dv(fd.FieldName))
                    Catch ex As Exception

                    End Try
            End Select
        Next
        Return totals
    End Function

    ''' <summary>
    ''' Hook that runs after sorting and group totals, before the grid columns are built.
    ''' </summary>
    Protected Overridable Sub DataGot()

    End Sub

    Protected Overridable Sub DataBound()

    End Sub
End Class

Public Class ReportsHelper
    ''' <summary>
    ''' True when there is no data source, when it is anything other than exactly a DataView (a
    ''' DataTable counts as empty), or when the view has no rows.
    ''' </summary>
    Public Shared Function IsGridEmpty(ByVal grid As System.Web.UI.WebControls.DataGrid) As Boolean
        Return (grid.DataSource Is Nothing OrElse grid.DataSource.GetType Is GetType(DataView) = False OrElse CType(grid.DataSource, DataView).Count = 0)
    End Function

    Public Shared Sub TwoReportGrids(ByVal grid1 As System.Web.UI.WebControls.DataGrid, ByVal grid2 As System.Web.UI.WebControls.DataGrid)
        ' Hides only the second grid, and only when both grids are empty.
        If IsGridEmpty(grid1) And IsGridEmpty(grid2) Then grid2.Visible = False
    End Sub
End Class
