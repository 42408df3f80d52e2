Namespace Operations

    ''' <summary>
    ''' Maps DatasourceField entities to RG_DatasourceField.
    ''' </summary>
    Public Class DACDatasourceFields
        Inherits Solvetix.Core.Mapping.MapperBase

        ''' <summary>
        ''' Names as text the list type for loaded fields: a plain EntityCollection, which is what
        ''' Datasource.Fields casts to.
        ''' </summary>
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ReportGenerator.Entities.EntityCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ReportGenerator.Entities.DatasourceField"
            End Get
        End Property

        ''' <summary>
        ''' Must agree with the PrimaryKeyMapping on DatasourceField.DatasourceFieldID.
        ''' </summary>
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "DatasourceFieldID"
            End Get
        End Property

        ''' <summary>
        ''' Must agree with the TableMapping attribute on DatasourceField.
        ''' </summary>
        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "RG_DatasourceField"
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Entities.DatasourceField)
            End Get
        End Property

        ''' <summary>
        ''' Returns the base Insert result, and only then calls FlushLists for the DatasourceField
        ''' type. If the base Insert throws, FlushLists is skipped. Only Insert is overridden here;
        ''' updates and deletes go straight to MapperBase.
        ''' </summary>
        Public Overrides Function Insert(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            Insert = MyBase.Insert(domainObj)
            FlushLists(GetType(Entities.DatasourceField))
        End Function

    End Class

End Namespace
