Namespace Entities

    ''' <summary>
    ''' Column types, stored as RG_DatasourceField.Datatype / RG_TemplateField.Datatype.
    ''' </summary>
    Public Enum DataTypeEnum
        [Boolean] = 0
        [String] = 1
        [Integer] = 2
        DateTime = 3
        [Decimal] = 4
    End Enum

    Public Enum AggregationTypeEnum
        None = 0
    End Enum

    Public Enum AlignmentEnum
        Left = 1
        Center = 2
        Right = 3
    End Enum

    Public Enum SortDirectionEnum
        Asc = 0
        Desc = 1
    End Enum

    ''' <summary>
    ''' The filter a report offers for a field when it is run (RG_TemplateField.DefaultFilter).
    ''' </summary>
    Public Enum DefaultFilterTypeEnum
        None = 0
        ExactValue = 1
        Dropdown = 2
        Range = 3
    End Enum

    Public Enum FilterConditionTypeEnum
        Exact = 0
        Contains = 1
        Between = 2
    End Enum

    Public Enum FilterDestinationEnum
        DataFilter = 0
    End Enum

End Namespace
