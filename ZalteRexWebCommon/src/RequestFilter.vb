' Builds a DataView row-filter expression for the request list from the selected filter values,
' and names the columns FilterList uses to fill each filter's drop-down. It follows the bug
' filter's scheme over request columns, with its own FilterField numbering: DateEntered for the
' date range and AssignedToDisplayName for the assignee. FilterString reads the inherited slot
' array by those numbers, so controls must be registered with FilterList under the same indexes.
Imports ZalteRex.DataFacade

Public Class RequestFilter
    Inherits Filter

    Public Enum FilterField
        None = 0
        ProjectID = 1
        Status = 2
        FromDate = 3
        ToDate = 4
        AssignedTo = 5
        Customer = 6
    End Enum

    ''' <summary>
    ''' Starts from the caller's condition, then adds one AND clause for each set slot. Slots 0 and
    ''' 7 to 10 match no case. A value that fails conversion is skipped through its own Try.
    ''' </summary>
    Public Overrides Function FilterString(ByVal sourceCondition As System.String) As String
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
                        Case RequestFilter.FilterField.ProjectID
                            AddCondition("ProjectID = " & GetStringValue(CInt(fVal(i))))
                        Case RequestFilter.FilterField.Status
                            ' -1 means any request not treated as completed; other numbers test
                            ' Status directly.
                            If GetStringValue(CInt(fVal(i))) <> "-1" Then
                                AddCondition("Status = " & GetStringValue(CInt(fVal(i))))
                            ElseIf GetStringValue(CInt(fVal(i))) = "-1" Then
                                AddCondition("TreatAsCompleted = 0")
                            End If
                        Case RequestFilter.FilterField.FromDate
                            ' The date is passed as a string, so GetStringValue single-quotes it
                            ' instead of using #M/D/YYYY#.
                            AddCondition("DateEntered >= " & GetStringValue(CDate(fVal(i)).ToString))
                        Case RequestFilter.FilterField.ToDate
                            ' Moves the end date to 23:59:59 of the same day, so a ToDate of the
                            ' 5th at midnight admits requests entered up to 23:59:59 on the 5th.
                            Dim dtd As Date = CDate(fVal(i)).AddHours(23)
                            Dim dtm As Date = dtd.AddMinutes(59)
                            Dim dts As Date = dtm.AddSeconds(59)
                            AddCondition("DateEntered <= " & GetStringValue(dts.ToString))
                        Case RequestFilter.FilterField.AssignedTo
                            nameStr = GetStringValue(CType(fVal(i), String))
                            ' The quoted, lowercased value is compared, so the Unassigned item
                            ' FilterList adds for empty or null names becomes an IS NULL test.
                            If nameStr.ToLower = "'unassigned'" Then
                                AddCondition("AssignedToDisplayName IS NULL")
                            Else
                                AddCondition("AssignedToDisplayName = " & GetStringValue(CType(fVal(i), String)))
                            End If
                        Case RequestFilter.FilterField.Customer
                            ' Int32.MaxValue picks requests with no customer. Unlike the project
                            ' filter, a CustomerID of 0 is not included.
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
    ''' Enum-typed indexer over the base slots, for example filter(FilterField.ToDate) = someDate.
    ''' </summary>
    Default Public Overloads Property FilterVal(ByVal field As RequestFilter.FilterField) As Object
        Get
            Return fVal(field)
        End Get
        Set(ByVal Value As Object)
            fVal(field) = Value
        End Set
    End Property

    #Region " Inherits "
    ''' <summary>
    ''' AssignedTo's empty default makes FilterList collapse empty or null names into one Unassigned
    ''' item. Customer's "0" default is collapsed too, leaving defaultFilterValue as passed in.
    ''' </summary>
    Public Overloads Overrides Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)
        Select Case CType(fieldIndex, RequestFilter.FilterField)
            Case RequestFilter.FilterField.AssignedTo
                supportsDefaultValue = True
                defaultValue = ""
                defaultFilterValue = "Unassigned"

            Case RequestFilter.FilterField.Customer
                supportsDefaultValue = True
                defaultValue = "0"

            Case Else
                supportsDefaultValue = False
                defaultValue = ""
                defaultFilterValue = ""
        End Select
    End Sub

    ''' <summary>
    ''' Indexes not listed, including None, return Nothing.
    ''' </summary>
    Public Overloads Overrides Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Select Case CType(fieldIndex, RequestFilter.FilterField)
            Case RequestFilter.FilterField.AssignedTo
                Return "AssignedToDisplayName"
            Case RequestFilter.FilterField.FromDate
                Return "DateEntered"
            Case RequestFilter.FilterField.ProjectID
                Return "ProjectName"
            Case RequestFilter.FilterField.Status
                Return "StatusName"
            Case RequestFilter.FilterField.ToDate
                Return "DateEntered"
            Case RequestFilter.FilterField.Customer
                Return "CompanyName"
        End Select
    End Function
    Public Overloads Overrides Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Select Case CType(fieldIndex, RequestFilter.FilterField)
            Case RequestFilter.FilterField.AssignedTo
                Return "AssignedToDisplayName"
            Case RequestFilter.FilterField.FromDate
                Return "DateEntered"
            Case RequestFilter.FilterField.ProjectID
                Return "ProjectID"
            Case RequestFilter.FilterField.Status
                Return "Status"
            Case RequestFilter.FilterField.ToDate
                Return "DateEntered"
            Case RequestFilter.FilterField.Customer
                Return "CustomerID"
        End Select
    End Function
    #End Region
End Class
