''' <summary>
''' Turns the task filter's stored field values into a condition string. FilterString resets the
''' inherited condition and adds the caller's condition, then walks the value array and appends one
''' or two comparisons per filled field, choosing the column and operator by the value's index in
''' FilterField. GetDefaultValue tells callers which fields offer a preset, and the two name lookups
''' give the display and value column for each index. The enum values are therefore the shared key
''' between the value array and all four methods.
''' </summary>
Public Class TaskFilter
    Inherits Filter


    ''' <summary>
    ''' The numbers are indexes into the inherited value array, so reordering or renumbering them
    ''' changes which column each stored value filters.
    ''' </summary>
    Public Enum FilterField
        None = 0
        ProjectID = 1
        Priority = 2
        Status = 3
        AssignedTo = 4
        FromDate = 5
        ToDate = 6
        Customer = 7
        Category = 8
        CreationDate = 9
        CompletionDate = 10
        CreatedBy = 11
        CompletedBy = 12
    End Enum

#Region "Methods"

    Public Overrides Function FilterString(ByVal sourceCondition As String) As String
        ResetConditionString()
        AddCondition(sourceCondition)
        Dim i As Int32
        Dim fieldVal As Object
        Dim dateSt As String
        Dim tmpDateTime As DateTime
        Dim dt As DateTime
        Dim dt59 As DateTime
        Dim dt0 As DateTime

        ' Indexes with no case below (None, CreatedBy, CompletedBy) add no condition. A value that
        ' fails conversion is caught by the empty Catch, which drops only that field.
        For i = LBound(fVal) To UBound(fVal)
            Try
                If Not fVal(i) Is Nothing Then
                    fieldVal = fVal(i)
                    Select Case i

                        Case FilterField.ProjectID
                            AddCondition("ProjectID = " & GetStringValue(CInt(fVal(i))))

                        Case FilterField.Priority
                            AddCondition("Priority = " & GetStringValue(CInt(fVal(i))))

                        Case FilterField.Status
                            ' The value -1 becomes TreatAsCompleted = 0 rather than a Status
                            ' comparison; any other number filters Status exactly.
                            If GetStringValue(CInt(fVal(i))) <> "-1" Then
                                AddCondition("Status = " & GetStringValue(CInt(fVal(i))))
                            ElseIf GetStringValue(CInt(fVal(i))) = "-1" Then
                                AddCondition("TreatAsCompleted = 0")
                            End If
                        Case FilterField.AssignedTo
                            dateSt = GetStringValue(CStr(fVal(i)))
                            ' The comparison is written against the single-quoted form, so the
                            ' value "Unassigned" in any letter case selects rows with no assignee.
                            If dateSt.ToLower = "'unassigned'" Then
                                AddCondition("AssignedToName IS NULL")
                            Else
                                AddCondition("AssignedToName = " & GetStringValue(CStr(fVal(i))))
                            End If

                        Case FilterField.FromDate
                            ' The date is formatted with DateTime.ToString, the current culture's
                            ' general format, before it is passed on.
                            AddCondition("CreationDate >= " & GetStringValue(CDate(fVal(i)).ToString))

                        Case FilterField.ToDate
                            ' Moving the bound to the day's last second keeps tasks created later
                            ' that day: a midnight value becomes 23:59:59 of the same day.
                            dt = CDate(fVal(i))
                            dt59 = dt.AddHours(23)
                            dt0 = dt59.AddMinutes(59)
                            tmpDateTime = dt0.AddSeconds(59)
                            AddCondition("CreationDate <= " & GetStringValue(tmpDateTime.ToString))

                        Case FilterField.Customer
                            ' Int32.MaxValue marks the choice for tasks with no customer: CustomerID 0
                            ' as the pages store a project without one, or null.
                            If fVal(i) = Int32.MaxValue Then
                                AddCondition("(CustomerID IS NULL OR CustomerID = 0)")
                            Else
                                AddCondition("CustomerID = " & GetStringValue(fVal(i)))
                            End If

                        Case FilterField.Category
                            AddCondition("CategoryID = " & GetStringValue(fVal(i)))

                        Case FilterField.CreationDate
                            dt = CDate(fVal(i))
                            AddCondition("CreationDate >= " & GetStringValue(dt.ToString))
                            ' The pair brackets a window that starts at the given time. A value at
                            ' 10:00 gives a window up to 09:59:59 the next day, so only a midnight
                            ' value covers exactly one calendar day.
                            AddCondition("CreationDate <= " & GetStringValue(dt.AddHours(23).AddMinutes(59).AddSeconds(59).ToString))

                        Case FilterField.CompletionDate
                            dt = CDate(fVal(i))
                            AddCondition("CompletionDate >= " & GetStringValue(dt.ToString))
                            AddCondition("CompletionDate <= " & GetStringValue(dt.AddHours(23).AddMinutes(59).AddSeconds(59).ToString))

                    End Select

                End If
            Catch
            End Try
        Next

        Return ConditionString
    End Function

    ''' <summary>
    ''' Only AssignedTo and Customer report a default. For Customer, defaultFilterValue is not
    ''' assigned, so the caller's ByRef variable keeps whatever it already held.
    ''' </summary>
    Public Overrides Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)
        Select Case fieldIndex
            Case FilterField.AssignedTo
                supportsDefaultValue = True
                defaultValue = ""
                ' This is the filter value that FilterString turns into AssignedToName IS NULL.
                defaultFilterValue = "Unassigned"
            Case FilterField.Customer
                supportsDefaultValue = True
                defaultValue = "0"
            Case FilterField.FromDate, FilterField.ToDate
                supportsDefaultValue = False
                defaultValue = ""
                defaultFilterValue = ""
            Case Else
                supportsDefaultValue = False
                defaultValue = ""
                defaultFilterValue = ""
        End Select
    End Sub

    ''' <summary>
    ''' An index outside the listed cases, such as None, returns Nothing. FromDate and ToDate both
    ''' show the EstCompletionDate column.
    ''' </summary>
    Public Overrides Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim value As String
        Select Case fieldIndex
            Case FilterField.AssignedTo
                value = "AssignedToName"
            Case FilterField.Category
                value = "CategoryName"
            Case FilterField.FromDate
                value = "EstCompletionDate"
            Case FilterField.ToDate
                value = "EstCompletionDate"
            Case FilterField.Priority
                value = "PriorityName"
            Case FilterField.Customer
                value = "CompanyName"
            Case FilterField.ProjectID
                value = "ProjectTitle"
            Case FilterField.Status
                value = "StatusName"
            Case FilterField.CreationDate
                value = "CreationDate"
            Case FilterField.CompletionDate
                value = "CompletionDate"
            Case FilterField.CompletedBy
                value = "CompletedByName"
            Case FilterField.CreatedBy
                value = "CreatedByName"
        End Select
        Return value
    End Function

    ''' <summary>
    ''' Gives the column that holds the key value. It differs from the display column where a name
    ''' stands for an ID, as CategoryName does for CategoryID.
    ''' </summary>
    Public Overrides Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim value As String
        Select Case fieldIndex
            Case FilterField.AssignedTo
                value = "AssignedToName"
            Case FilterField.Category
                value = "CategoryID"
            Case FilterField.FromDate
                value = "EstCompletionDate"
            Case FilterField.ToDate
                value = "EstCompletionDate"
            Case FilterField.Priority
                value = "Priority"
            Case FilterField.Customer
                value = "CustomerID"
            Case FilterField.ProjectID
                value = "ProjectID"
            Case FilterField.Status
                value = "Status"
            Case FilterField.CreationDate
                value = "CreationDate"
            Case FilterField.CompletionDate
                value = "CompletionDate"
            Case FilterField.CompletedBy
                value = "CompletedBy"
            Case FilterField.CreatedBy
                value = "CreatedBy"
        End Select
        Return value
    End Function

#End Region

End Class
