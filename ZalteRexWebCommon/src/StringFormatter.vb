''' <summary>
''' Collapses rows of a DataTable that share a value in a primary column, so that each chosen
''' "formatted" column holds the group's distinct values joined by &lt;br&gt;. The constructors pick
''' the formatted columns, by case-insensitive pattern on names or by position, and only when the
''' table has rows. MergeColumns walks the source rows, fetches each group with a Select filter on
''' the primary column, and writes into a clone of the table. The primary column is the first column
''' that is not formatted. Result rows are matched through IndexOf and IsRowsEqual, which ignore
''' formatted columns, so rows that differ only in those columns merge into one.
''' </summary>
Public Class StringFormatter
    Private _primaryColumnName As String = String.Empty
    Private _formattedColumnsNames As String()
    Private _source As DataTable

    Private Property PrimaryColumnName() As String
        Get
            ' The found name is cached in the field; if every column is formatted, or source or
            ' names are missing, it stays empty and the search reruns on each read.
            If _primaryColumnName = String.Empty Then
                If Not Source Is Nothing AndAlso Not FormattedColumnsNames Is Nothing Then
                    Dim i As Integer
                    ' searching first column which is not formatted
                    For i = 0 To Source.Columns.Count - 1
                        If Array.IndexOf(FormattedColumnsNames, Source.Columns(i).ColumnName) < 0 Then
                            ' Yes we have found our column
                            _primaryColumnName = Source.Columns(i).ColumnName
                            Exit For
                        End If
                    Next
                End If
            End If
            Return _primaryColumnName
        End Get
        Set(ByVal Value As String)
            _primaryColumnName = Value
        End Set
    End Property

    Public ReadOnly Property FormattedColumnsNames() As String()
        Get
            Return _formattedColumnsNames
        End Get
    End Property

    Public ReadOnly Property Source() As DataTable
        Get
            Return _source
        End Get
    End Property

    Public Sub New(ByVal source As DataTable, ByVal ParamArray formattedColumnsNames As String())
        _source = source
        ' With no table or an empty table the names array stays Nothing, which makes MergeColumns
        ' return the source unchanged.
        If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
            Dim arr As ArrayList = New ArrayList
            For i As Integer = 0 To Source.Columns.Count - 1
                Dim Name As String = Source.Columns.Item(i).ColumnName
                For Each fName As String In formattedColumnsNames
                    ' Each argument is used as a regular expression inside .*arg.*, so a column is
                    ' picked when its name contains a match anywhere, ignoring case; argument date
                    ' picks both StartDate and DATE_END.
                    Dim Match As Text.RegularExpressions.Group = Text.RegularExpressions.Regex.Match(Name, String.Format(".*{0}.*", fName), Text.RegularExpressions.RegexOptions.IgnoreCase)
                    If Match.Success Then
                        arr.Add(Name)
                    End If
                Next
            Next
            _formattedColumnsNames = arr.ToArray(GetType(String))
        End If
    End Sub

    Public Sub New(ByVal source As DataTable, ByVal ParamArray formattedColumns As Integer())
        _source = source
        If Not Source Is Nothing AndAlso Source.Rows.Count > 0 Then
            Dim arr As ArrayList = New ArrayList
            For i As Integer = 0 To Source.Columns.Count - 1
                If Array.IndexOf(formattedColumns, i) >= 0 Then
                    Dim Name As String = Source.Columns.Item(i).ColumnName
                    arr.Add(Name)
                End If
            Next
            _formattedColumnsNames = arr.ToArray(GetType(String))
        End If
    End Sub

    Public Function MergeColumns() As DataTable
        If FormattedColumnsNames Is Nothing OrElse FormattedColumnsNames.Length = 0 Then
            Return Source
        End If

        Try
            ' Rows are read from a copy and written to ResultTable, a Clone with the same columns
            ' in the same order but no rows.
            Dim formattedSource As DataTable = Source.Copy
            Dim RowCounter As Integer = -1
            Dim RowsIndexies() As Integer
            Dim ResultTable As DataTable = Source.Clone

            For Each col As String In FormattedColumnsNames
                ' DataType can change here only because the clone is still empty; this lets a
                ' numeric or date column hold joined text.
                ResultTable.Columns(col).DataType = GetType(String)
            Next

            ' rows cycle
            For i As Integer = 0 To formattedSource.Rows.Count - 1
                Dim Rowi As DataRow = formattedSource.Rows(i)

                ' Rows whose primary value is already in RowsIndexies are skipped, since their
                ' group was handled at its first row; the value is recorded as Integer, so a
                ' non-convertible value throws.
                If RowsIndexies Is Nothing OrElse Array.IndexOf(RowsIndexies, Rowi(PrimaryColumnName)) < 0 Then

                    ' We starts new row processing
                    RowCounter += 1
                    ReDim Preserve RowsIndexies(RowCounter)
                    RowsIndexies(RowCounter) = CType(Rowi(PrimaryColumnName), Integer)

                    Dim PrimaryRows As DataRow() = FindbyPrimaryColumn(formattedSource, Rowi(PrimaryColumnName))
                    ' columns cycle
                    For Each ColN As String In FormattedColumnsNames
                        ' With Id primary and Tag formatted, source rows (1, X, a) and (1, X, b)
                        ' give a<br>b; the first row is created with that Tag, the second matches
                        ' it ignoring Tag, so one row results, while a difference in X would give
                        ' two rows each holding a<br>b.
                        Dim tmpval As String = GetFormattedValue(PrimaryRows, ColN)
                        Dim j As Integer
                        ' clone all rows
                        For Each PRow As DataRow In PrimaryRows
                            ' A row created on an earlier column pass is found again here, so each
                            ' formatted column replaces the raw value copied from the prototype.
                            j = IndexOf(ResultTable, PRow)
                            If j < 0 Then
                                CreateNewRow(ResultTable, PRow, ColN, tmpval)
                            Else
                                If IsDBNull(ResultTable.Rows(j)(ColN)) OrElse ResultTable.Rows(j)(ColN) <> tmpval Then
                                    ResultTable.Rows(j)(ColN) = tmpval
                                End If
                            End If
                        Next
                    Next
                End If
            Next

            ' The result keeps the source view's filter and sort for callers that bind to
            ' DefaultView.
            ResultTable.DefaultView.RowFilter = Source.DefaultView.RowFilter
            ResultTable.DefaultView.Sort = Source.DefaultView.Sort

            Return ResultTable

        Catch ex As Exception
            ' Any exception returns the unmerged source, so a failed merge looks the same as a
            ' table with nothing to merge.
            Return Source
        End Try

    End Function

    ''' <summary>
    ''' The value goes in unquoted, so the filter suits numeric keys; column Id and value 5 give Id
    ''' = 5.
    ''' </summary>
    Private Function FindbyPrimaryColumn(ByVal dt As DataTable, ByVal value As String) As DataRow()
        Return dt.Select(String.Format(PrimaryColumnName & " = {0}", value))
    End Function

    ''' <summary>
    ''' Keeps the column's distinct, non-null, non-empty string values in row order; values a,
    ''' empty, b, a, DBNull give a&lt;br&gt;b, and none gives an empty string.
    ''' </summary>
    Private Function GetFormattedValue(ByVal rows() As DataRow, ByVal columnName As String) As String
        Dim arr As ArrayList = New ArrayList
        For i As Integer = 0 To rows.Length - 1
            If Not IsDBNull(rows(i)(columnName)) AndAlso Not arr.Contains(CType(rows(i)(columnName), String)) AndAlso CType(rows(i)(columnName), String) <> "" Then
                arr.Add(CType(rows(i)(columnName), String))
            End If
        Next

        Return String.Join("<br>", CType(arr.ToArray(GetType(String)), String()))
    End Function

    ''' <summary>
    ''' Linear scan for the first row equal under IsRowsEqual; -1 for an empty table or no match.
    ''' </summary>
    Private Function IndexOf(ByVal dt As DataTable, ByVal row As DataRow) As Integer
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return -1
        Else
            For i As Integer = 0 To dt.Rows.Count - 1
                If IsRowsEqual(row, dt.Rows(i)) Then
                    Return i
                End If
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Reads r1 by position and r2 by column name, skipping formatted columns; two DBNull values
    ''' are equal, DBNull against a value is not, and two Nothing rows are equal while one Nothing
    ''' is not.
    ''' </summary>
    Private Function IsRowsEqual(ByVal r1 As DataRow, ByVal r2 As DataRow) As Boolean
        If r1 Is Nothing Or r2 Is Nothing Then
            Return r1 Is Nothing And r2 Is Nothing
        End If
        For i As Integer = 0 To r1.ItemArray.Length - 1
            Dim colName As String = r1.Table.Columns(i).ColumnName
            If Array.IndexOf(FormattedColumnsNames, colName) < 0 Then
                If IsDBNull(r1(i)) OrElse IsDBNull(r2(colName)) Then
                    If Not (IsDBNull(r1(i)) And IsDBNull(r2(colName))) Then
                        Return False
                    End If
                Else
                    If r1(i) <> r2(colName) Then
                        Return False
                    End If
                End If
            End If
        Next
        Return True
    End Function

    Private Sub CreateNewRow(ByRef dt As DataTable, ByVal prototype As DataRow, ByVal column As String, ByVal value As String)
        Dim Row As DataRow = dt.NewRow
        ' Copying ItemArray by position relies on dt being a Clone of the source with the same
        ' column order.
        Row.ItemArray = prototype.ItemArray
        Row(column) = value
        dt.Rows.Add(Row)
    End Sub
End Class
