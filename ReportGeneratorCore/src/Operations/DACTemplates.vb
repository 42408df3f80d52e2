Namespace Operations

    ''' <summary>
    ''' Maps Template entities to RG_Template.
    ''' </summary>
    Public Class DACTemplates
        Inherits Solvetix.Core.Mapping.MapperBase

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                ' Unlike DACTemplateFields, the collection type here is the general
                ' EntityCollection rather than a Template-specific collection.
                Return "ReportGenerator.Entities.EntityCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ReportGenerator.Entities.Template"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "TemplateID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "RG_Template"
            End Get
        End Property

        ''' <summary>
        ''' Insert is not overridden in this mapper, so inserting a Template leaves cached lists as
        ''' they are, unlike DACTemplateFields, which flushes TemplateField lists after each insert.
        ''' </summary>
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Entities.Template)
            End Get
        End Property

    End Class

End Namespace
