''' <summary>
''' Base for list filters. Subclasses turn the values in the shared slot array into a DataView
''' row-filter string using the condition builder and value formatter here. They also tell
''' FilterList their value columns, display columns and default entries.
''' </summary>
Public MustInherit Class Filter

    ' creates a filter expression for a data view
    Public MustOverride Function FilterString(ByVal sourceCondition As String) As String

    ' returns value field name by field index
    Public MustOverride Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String

    ' returns display field name by field index
    Public MustOverride Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String

    Public MustOverride Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)

    ''' <summary>
    ''' Eleven slots, indexes 0 to 10, addressed by each subclass's FilterField numbers.
    ''' </summary>
    Protected fVal(10) As Object
    Private _fstr As String = ""

    Default Public Overloads Property FilterVal(ByVal field As Integer) As Object
        Get
            Return fVal(field)
        End Get
        Set(ByVal Value As Object)
            fVal(field) = Value
        End Set
    End Property


    Protected Property ConditionString() As String
        Get
            Return _fstr
        End Get
        Set(ByVal Value As String)
            _fstr = Value
        End Set
    End Property

    Protected Sub ResetConditionString()
        _fstr = ""
    End Sub

    ''' <summary>
    ''' Empty conditions are skipped and the rest are joined with AND; for example, "A" then "B"
    ''' gives "A AND B".
    ''' </summary>
    Protected Sub AddCondition(ByVal cond As String)
        If cond = "" Then
            Exit Sub
        End If
        If _fstr = "" Then
            _fstr = cond
        Else
            _fstr += " AND " + cond
        End If
    End Sub

    ''' <summary>
    ''' Int32 comes back bare and DateTime as #M/D/YYYY# with the time dropped. Anything else is
    ''' single-quoted with apostrophes doubled, so O'Neil becomes 'O''Neil'. A Nothing value throws
    ''' on GetType.
    ''' </summary>
    Protected Function GetStringValue(ByVal val As Object) As String
        Dim sValName As String
        sValName = val.GetType.Name.ToLower

        If sValName = "int32" Then
            Return val.ToString
        ElseIf sValName = "datetime" Then
            Dim dt As DateTime
            dt = CType(val, DateTime)

            Return "#" & dt.Month.ToString & "/" & dt.Day.ToString & "/" & dt.Year.ToString & "#"
        Else
            Return "'" & val.ToString.Replace("'", "''") & "'"
        End If
    End Function
End Class
