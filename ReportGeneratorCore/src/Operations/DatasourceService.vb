Imports Solvetix.Core.Mapping

Namespace Operations

    ''' <summary>
    ''' Access to the report data sources and their fields.
    ''' </summary>
    Public Class DatasourceService

        Public Shared ReadOnly Property Mapper() As DACDatasources
            Get
                ' Each read fetches the mapper from the registry again; CType throws
                ' InvalidCastException if the mapper registered for Datasource is not a
                ' DACDatasources, and FieldsMapper does the same for DatasourceField.
                Return CType(MapperRegistry.GetMapper(GetType(Entities.Datasource)), DACDatasources)
            End Get
        End Property

        Public Shared ReadOnly Property FieldsMapper() As DACDatasourceFields
            Get
                Return CType(MapperRegistry.GetMapper(GetType(Entities.DatasourceField)), DACDatasourceFields)
            End Get
        End Property

    End Class

End Namespace
