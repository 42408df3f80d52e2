Namespace Entities

    ''' <summary>
    ''' A condition on one report field. Exact compares with Value, or with any item when Value is
    ''' an array (a list of picked values); Contains looks for the text in the field; Between takes
    ''' a two-item array of bounds, both included.
    ''' </summary>
    Public Class FieldFilterCondition
        Private _field As TemplateField
        Private _conditionType As FilterConditionTypeEnum = FilterConditionTypeEnum.Exact
        Private _value As Object

        Public Sub New(ByVal field As TemplateField)
            _field = field
        End Sub

        Public ReadOnly Property Field() As TemplateField
            Get
                Return _field
            End Get
        End Property

        Public Property ConditionType() As FilterConditionTypeEnum
            Get
                Return _conditionType
            End Get
            Set(ByVal Value As FilterConditionTypeEnum)
                _conditionType = Value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(ByVal Value As Object)
                _value = Value
            End Set
        End Property

        ''' <summary>
        ''' A field the rows lack, or an empty text for an exact value, leaves the rows as they are.
        ''' </summary>
        Friend Function Matches(ByVal row As DataRow) As Boolean
            If _value Is Nothing OrElse Not row.Table.Columns.Contains(_field.FieldName) Then Return True
            Dim cell As Object = row(_field.FieldName)
            If TypeOf _value Is Array Then
                Dim items As Array = CType(_value, Array)
                If _conditionType = FilterConditionTypeEnum.Between Then
                    If cell Is DBNull.Value Then Return False
                    Return Compare(cell, items.GetValue(0)) >= 0 AndAlso Compare(cell, items.GetValue(1)) <= 0
                End If
                Dim text As String = cell.ToString().Trim()
                For Each item As Object In items
                    If String.Equals(text, CStr(item)) Then Return True
                Next
                Return False
            End If
            If TypeOf _value Is String AndAlso CStr(_value) = "" Then Return True
            If cell Is DBNull.Value Then Return False
            If _conditionType = FilterConditionTypeEnum.Contains Then
                Return cell.ToString().IndexOf(CStr(_value), StringComparison.OrdinalIgnoreCase) >= 0
            End If
            If TypeOf _value Is DateTime Then Return Convert.ToDateTime(cell).Date = CDate(_value).Date
            Return Compare(cell, _value) = 0
        End Function

        Private Shared Function Compare(ByVal cell As Object, ByVal bound As Object) As Integer
            If TypeOf bound Is DateTime Then Return Convert.ToDateTime(cell).CompareTo(CDate(bound))
            If TypeOf bound Is Boolean Then Return Convert.ToBoolean(cell).CompareTo(CBool(bound))
            If TypeOf bound Is String Then Return String.Compare(cell.ToString(), CStr(bound), True)
            Return Convert.ToDecimal(cell).CompareTo(Convert.ToDecimal(bound))
        End Function

    End Class

End Namespace
