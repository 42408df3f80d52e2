''' <summary>
''' Project list filter with a single Customer field at index 1. FilterString turns its stored value
''' into a CustomerID condition ANDed onto the caller's condition. The overrides tell FilterList to
''' list customers by CompanyName with CustomerID as the item value. There is no enum-typed indexer
''' here, so values are set through the base Integer indexer.
''' </summary>
Public Class ProjectFilter
    Inherits Filter

    Public Enum FilterField
        None = 0
        Customer = 1
    End Enum

    ' creates a filter expression for a data view
    Public Overloads Overrides Function FilterString(ByVal sourceCondition As String) As String
        ' The condition is rebuilt on each call and only slot 1 is acted on. A value that fails
        ' the comparison is dropped by the empty Catch, leaving the caller's condition unchanged.
        ResetConditionString()
        AddCondition(sourceCondition)

        Dim i As Integer
        Dim cv As Object
        Dim pf As ProjectFilter.FilterField
        For i = LBound(fVal) To UBound(fVal)

            Try

                If Not fVal(i) Is Nothing Then

                    cv = fVal(i)
                    pf = CType(i, ProjectFilter.FilterField)
                    Select Case pf
                        Case ProjectFilter.FilterField.Customer
                            ' Int32.MaxValue selects projects with no customer: CustomerID 0 as the pages
                            ' store it, or null. Any other value is matched against CustomerID.
                            If fVal(i) = Int32.MaxValue Then
                                AddCondition("(CustomerID IS NULL OR CustomerID = 0)")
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

#Region " Inherits "
    Public Overloads Overrides Sub GetDefaultValue(ByVal fieldIndex As Integer, ByRef supportsDefaultValue As Boolean, ByRef defaultValue As String, ByRef defaultFilterValue As String)
        Dim enumVal As ProjectFilter.FilterField

        enumVal = CType(fieldIndex, ProjectFilter.FilterField)

        ' FilterList collapses Customer rows whose value trims to "0" into one default entry.
        ' defaultFilterValue is left as passed in.
        If enumVal = ProjectFilter.FilterField.Customer Then
            supportsDefaultValue = True
            defaultValue = "0"
        Else
            supportsDefaultValue = False
            defaultValue = ""
            defaultFilterValue = ""
        End If

    End Sub

    Public Overloads Overrides Function GetDisplayFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim enumVal As ProjectFilter.FilterField
        enumVal = CType(fieldIndex, ProjectFilter.FilterField)
        ' Any other index returns Nothing.
        If enumVal = ProjectFilter.FilterField.Customer Then
            Return "CompanyName"
        Else
        End If
    End Function
    Public Overloads Overrides Function GetValueFieldNameByIndex(ByVal fieldIndex As Integer) As String
        Dim enumVal As ProjectFilter.FilterField
        enumVal = CType(fieldIndex, ProjectFilter.FilterField)
        If enumVal = ProjectFilter.FilterField.Customer Then
            Return "CustomerID"
        Else
        End If
    End Function
#End Region

End Class
