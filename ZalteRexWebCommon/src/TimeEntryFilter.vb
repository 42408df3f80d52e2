''' <summary>
''' Builds the condition string for time entries from three indexed values: the user who entered
''' them, a lower entry date and an upper entry date. Each is appended as its own comparison after
''' the caller's condition. The other overrides report no defaults and map each index to its display
''' and value column.
''' </summary>
Public Class TimeEntryFilter
    Inherits Filter

    ''' <summary>
    ''' Values index the inherited value array starting at zero, so index 0 holds the user.
    ''' </summary>
    Public Enum FilterField
        UserID = 0
        DateFrom = 1
        DateTo = 2
    End Enum

#Region "Methods"

    Public Overrides Function FilterString(ByVal sourceCondition As String) As String
        ResetConditionString()
        AddCondition(sourceCondition)
        Dim i As Int32
        Dim fieldVal As Object

        ' A value that fails conversion is caught and skipped, so the remaining fields still
        ' apply.
        For i = LBound(fVal) To UBound(fVal)
            Try
                If Not fVal(i) Is Nothing Then
                    fieldVal = fVal(i)
                    Select Case i
                        Case FilterField.UserID
                            AddCondition("EnteredBy = " & GetStringValue(CInt(fVal(i))))
                        Case FilterField.DateFrom
                            AddCondition("EntryDate >= " & GetStringValue(CDate(fVal(i)).ToString))

                        Case FilterField.DateTo
                            ' Unlike the task filter, the upper date is not pushed to the day's
                            ' end, so a midnight value excludes entries later that same day.
                            AddCondition("EntryDate <= " & GetStringValue(CDate(fVal(i)).ToString))

                    End Select

                End If
            Catch
            End Try
        Next

        Return ConditionString
    End Function

    Public Overrides Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)
        supportsDefaultValue = False
        defaultFilterValue = ""
        defaultValue = ""

    End Sub

    Public Overrides Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim value As String
        Select Case fieldIndex
            Case FilterField.UserID
                value = "EnteredByName"
            Case FilterField.DateFrom
                value = "EntryDate"
            Case FilterField.DateTo
                value = "EntryDate"
        End Select
        Return value
    End Function

    Public Overrides Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim value As String
        Select Case fieldIndex
            Case FilterField.UserID
                value = "EnteredBy"
            Case FilterField.DateFrom
                value = "EntryDate"
            Case FilterField.DateTo
                value = "EntryDate"
        End Select
        Return value
    End Function

#End Region

End Class
