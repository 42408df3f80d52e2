Namespace Operations

    ''' <summary>
    ''' Maps DatasourceParam entities to RG_DatasourceParam.
    ''' </summary>
    Public Class DACDatasourceParams
        Inherits Solvetix.Core.Mapping.MapperBase

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                ' Names as text the DatasourceParamCollection type. Datasource.Params casts its
                ' loaded list to that type to get FindParam.
                Return "ReportGenerator.Entities.DatasourceParamCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ReportGenerator.Entities.DatasourceParam"
            End Get
        End Property

        ''' <summary>
        ''' Must agree with the PrimaryKeyMapping on DatasourceParam.DatasourceParamID.
        ''' </summary>
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "DatasourceParamID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                ' Must agree with the TableMapping attribute on DatasourceParam. Unlike
                ' DACDatasourceFields, this mapper does not override Insert.
                Return "RG_DatasourceParam"
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Entities.DatasourceParam)
            End Get
        End Property

    End Class

End Namespace
