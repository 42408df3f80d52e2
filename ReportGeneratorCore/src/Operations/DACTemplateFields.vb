Namespace Operations

    ''' <summary>
    ''' Maps TemplateField entities to RG_TemplateField.
    ''' </summary>
    Public Class DACTemplateFields
        Inherits Solvetix.Core.Mapping.MapperBase

        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                ' The persistent and collection types are given as full type-name strings, while
                ' DomainObjectType names the type directly, so the three need to stay in step.
                Return "ReportGenerator.Entities.TemplateFieldCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ReportGenerator.Entities.TemplateField"
            End Get
        End Property

        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "TemplateFieldID"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "RG_TemplateField"
            End Get
        End Property

        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(Entities.TemplateField)
            End Get
        End Property

        Public Overrides Function Insert(ByRef domainObj As Solvetix.Core.Interfaces.IDomainObject) As Boolean
            ' The base insert's result is kept as the return value, and FlushLists runs whatever
            ' that result was, making every object in the global identity map drop its cached
            ' TemplateField lists so that a parent Template reloads Fields with the new field.
            Insert = MyBase.Insert(domainObj)
            FlushLists(GetType(Entities.TemplateField))
        End Function

    End Class

End Namespace
