' Builds a DataView row-filter expression for the bug list from the selected filter values, and
' tells FilterList which columns fill each filter's drop-down. FilterString reads the inherited
' slot array by FilterField number, turns each set slot into a condition and joins it with AND
' onto the caller's condition. FilterList calls the field-name and default-value methods for each
' registered index, so controls must be registered under these same enum numbers.
Imports ZalteRex.BusinessLogic.Entities

Public Class BugFilter
    Inherits Filter

    Public Enum FilterField
        None = 0
        ProjectID = 1
        Priority = 2
        Status = 3
        AssignedTo = 4
        FromDate = 5
        ToDate = 6
        Customer = 7
    End Enum

    ''' <summary>
    ''' The condition is rebuilt from scratch on each call, so repeated calls do not pile up
    ''' clauses. Slot 0 (None) and slots 8 to 10 match no case and are ignored. Each slot has its
    ''' own Try, so a value that fails conversion, such as a non-numeric ProjectID string, is
    ''' dropped and the other fields still apply.
    ''' </summary>
    Public Overrides Function FilterString(ByVal sourceCondition As String) As String
        ResetConditionString()
        AddCondition(sourceCondition)

        Dim nameStr As String
        Dim i As Integer
        Dim cv As Object
        For i = LBound(fVal) To UBound(fVal)
            Try
                If Not fVal(i) Is Nothing Then
                    cv = fVal(i)
                    Select Case i
                        Case BugFilter.FilterField.ProjectID
                            AddCondition("ProjectID = " & GetStringValue(CInt(fVal(i))))
                        Case BugFilter.FilterField.Priority
                            AddCondition("Priority = " & GetStringValue(CInt(fVal(i))))
                        Case BugFilter.FilterField.Status
                            ' -1 means every bug not treated as completed rather than a literal
                            ' status: "3" gives "Status = 3", while "-1" gives "TreatAsCompleted =
                            ' 0".
                            If GetStringValue(CInt(fVal(i))) <> "-1" Then
                                AddCondition("Status = " & GetStringValue(CInt(fVal(i))))
                            ElseIf GetStringValue(CInt(fVal(i))) = "-1" Then
                                AddCondition("TreatAsCompleted = 0")
                            End If
                        Case BugFilter.FilterField.AssignedTo
                            ' GetStringValue quotes the string, so the test is against
                            ' "'unassigned'" with the quotes. This matches the Unassigned item
                            ' FilterList adds for empty or null names, and it becomes an IS NULL
                            ' test.
                            nameStr = GetStringValue(CType(fVal(i), String))
                            If nameStr.ToLower = "'unassigned'" Then
                                AddCondition("AssignedToUserName IS NULL")
                            Else
                                AddCondition("AssignedToUserName = " & GetStringValue(CType(fVal(i), String)))
                            End If
                        Case BugFilter.FilterField.FromDate
                            ' The date is turned into a string first, so GetStringValue
                            ' single-quotes it instead of using the #M/D/YYYY# form.
                            AddCondition("DateOpened >= " & GetStringValue(CDate(fVal(i)).ToString))
                        Case BugFilter.FilterField.ToDate
                            ' Moves the end date to 23:59:59 of the same day so bugs opened any
                            ' time that day pass. For example, midnight on the 5th becomes
                            ' 23:59:59 on the 5th.
                            Dim dtd As Date = CDate(fVal(i)).AddHours(23)
                            Dim dtm As Date = dtd.AddMinutes(59)
                            Dim dts As Date = dtm.AddSeconds(59)
                            AddCondition("DateOpened <= " & GetStringValue(dts.ToString))
                        Case BugFilter.FilterField.Customer
                            ' Int32.MaxValue selects bugs with no customer. Any other value is
                            ' compared with CustomerID and is quoted if it arrives as a string.
                            If fVal(i) = Int32.MaxValue Then
                                AddCondition("CustomerID IS NULL")
                            Else
                                AddCondition("CustomerID = " & GetStringValue(fVal(i)))
                            End If
                    End Select
                End If
            Catch
            End Try
        Next
        Return ConditionString
    End Function

    ''' <summary>
    ''' Enum-typed indexer over the same slots as the base Integer indexer, so callers can write
    ''' filter(FilterField.Status) = value.
    ''' </summary>
    Default Public Overloads Property FilterVal(ByVal field As BugFilter.FilterField) As Object
        Get
            Return fVal(field)
        End Get
        Set(ByVal Value As Object)
            fVal(field) = Value
        End Set
    End Property

#Region " Inherits "
    ''' <summary>
    ''' For AssignedTo, FilterList collapses rows whose trimmed name equals the empty default into
    ''' one "Unassigned" item. Customer rows with value "0" are collapsed the same way, but
    ''' defaultFilterValue is left as passed in.
    ''' </summary>
    Public Overloads Overrides Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)
        Select Case CType(fieldIndex, BugFilter.FilterField)
            Case BugFilter.FilterField.AssignedTo
                supportsDefaultValue = True
                defaultValue = ""
                defaultFilterValue = "Unassigned"

            Case BugFilter.FilterField.Customer
                supportsDefaultValue = True
                defaultValue = "0"

            Case Else
                supportsDefaultValue = False
                defaultValue = ""
                defaultFilterValue = ""
        End Select
    End Sub

    ''' <summary>
    ''' Returns the column used for the item text. Any index not listed returns Nothing.
    ''' </summary>
    Public Overloads Overrides Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Select Case CType(fieldIndex, BugFilter.FilterField)
            Case BugFilter.FilterField.AssignedTo
                Return "AssignedToUserName"
            Case BugFilter.FilterField.FromDate
                Return "DateOpened"
            Case BugFilter.FilterField.Priority
                Return "PriorityString"
            Case BugFilter.FilterField.ProjectID
                Return "ProjectName"
            Case BugFilter.FilterField.Status
                Return "StatusName"
            Case BugFilter.FilterField.ToDate
                Return "DateOpened"
            Case BugFilter.FilterField.Customer
                Return "CompanyName"
        End Select
    End Function
    Public Overloads Overrides Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Select Case CType(fieldIndex, BugFilter.FilterField)
            Case BugFilter.FilterField.AssignedTo
                Return "AssignedToUserName"
            Case BugFilter.FilterField.FromDate
                Return "DateOpened"
            Case BugFilter.FilterField.Priority
                Return "Priority"
            Case BugFilter.FilterField.ProjectID
                Return "ProjectID"
            Case BugFilter.FilterField.Status
                Return "Status"
            Case BugFilter.FilterField.ToDate
                Return "DateOpened"
            Case BugFilter.FilterField.Customer
                Return "CustomerID"
        End Select
    End Function
#End Region
End Class
