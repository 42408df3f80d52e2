Imports System.Globalization

''' <summary>
''' Reads tasks from the lines of a CSV file. Fields are separated by the given separator and may
''' be enclosed in double quotes (a doubled quote inside stands for one quote). Dates are read in
''' the current culture, durations in hours.
''' </summary>
Public Class CsvParser

    ''' <summary>
    ''' The fields of one line, quotes removed.
    ''' </summary>
    Public Function Split(ByVal line As String, ByVal separator As String) As String()
        Dim fields As New ArrayList
        Dim field As New System.Text.StringBuilder
        Dim quoted As Boolean = False
        Dim i As Integer = 0
        If line Is Nothing Then line = ""
        While i < line.Length
            Dim c As Char = line.Chars(i)
            If quoted Then
                If c = """"c AndAlso i + 1 < line.Length AndAlso line.Chars(i + 1) = """"c Then
                    field.Append(c)
                    i += 1
                ElseIf c = """"c Then
                    quoted = False
                Else
                    field.Append(c)
                End If
            ElseIf c = """"c Then
                quoted = True
            ElseIf String.CompareOrdinal(line, i, separator, 0, separator.Length) = 0 Then
                fields.Add(field.ToString())
                field.Length = 0
                i += separator.Length - 1
            Else
                field.Append(c)
            End If
            i += 1
        End While
        fields.Add(field.ToString())
        Return CType(fields.ToArray(GetType(String)), String())
    End Function

    ''' <summary>
    ''' Builds the tasks of the lines. columns maps the task fields ("Name", "Description", "Id",
    ''' "ParentId", "Duration", "Created", "Start on", "End on") to the column index that holds
    ''' them (-1 or missing: none; "Created" has no task field to go to). A task whose ParentId is
    ''' the Id of another task becomes its subtask; the others are top-level tasks of the result.
    ''' Without an Id column the tasks are numbered in the order read. Empty lines are skipped.
    ''' </summary>
    Public Function ParseFile(ByVal lines As ICollection, ByVal columns As Hashtable) As ImportProject
        Dim project As New ImportProject
        Dim tasks As New ArrayList
        Dim parents As New Hashtable
        Dim byId As New Hashtable
        Dim count As Integer = 0
        For Each line As String In lines
            If line Is Nothing OrElse line.Trim() = "" Then Continue For
            Dim cells() As String = Split(line, ";")
            Dim task As New ImportTask
            count += 1
            Dim id As String = Cell(cells, columns, "Id")
            If id = "" OrElse byId.ContainsKey(id) Then id = "#" & count
            task.Uid = count
            If Cell(cells, columns, "Name") <> "" Then task.Name = Cell(cells, columns, "Name")
            task.Description = Cell(cells, columns, "Description")
            Dim duration As Decimal
            If Decimal.TryParse(Cell(cells, columns, "Duration"), NumberStyles.Number, CultureInfo.CurrentCulture, duration) Then task.Duration = CInt(Math.Round(duration))
            Dim d As Date
            If Date.TryParse(Cell(cells, columns, "Start on"), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then task.StartDate = d
            If Date.TryParse(Cell(cells, columns, "End on"), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then task.EndDate = d
            byId(id) = task
            parents(task) = Cell(cells, columns, "ParentId")
            tasks.Add(task)
        Next
        For Each task As ImportTask In tasks
            Dim parent As ImportTask = CType(byId(CStr(parents(task))), ImportTask)
            If parent Is Nothing OrElse parent Is task Then
                project.AddTask(task)
            Else
                parent.AddTask(task)
            End If
        Next
        Return project
    End Function

    Private Shared Function Cell(ByVal cells() As String, ByVal columns As Hashtable, ByVal name As String) As String
        Dim index As Integer
        If Not Integer.TryParse(CStr(columns(name)), index) OrElse index < 0 OrElse index >= cells.Length Then Return ""
        Return cells(index).Trim()
    End Function

End Class
