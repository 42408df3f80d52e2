Namespace Operations

    ''' <summary>
    ''' Maps Datasource entities to RG_DataSource.
    ''' </summary>
    Public Class DACDatasources
        Inherits Solvetix.Core.Mapping.MapperBase

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                ' A plain EntityCollection; a list of data sources needs no typed lookup like
                ' FindParam.
                Return "ReportGenerator.Entities.EntityCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ReportGenerator.Entities.Datasource"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                ' Must agree with the PrimaryKeyMapping on Datasource.DatasourceID, which
                ' Template.Datasource passes to Find.
                Return "DatasourceID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                ' Spelled with a capital S to match the TableMapping attribute on Datasource.
                ' Unlike DACDatasourceFields, this mapper does not override Insert.
                Return "RG_DataSource"
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Entities.Datasource)
            End Get
        End Property

    End Class

End Namespace
