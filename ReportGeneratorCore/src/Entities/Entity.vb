Imports Solvetix.Core.Interfaces

Namespace Entities

    ''' <summary>
    ''' Base of the report generator's persistent objects (the RG_* tables).
    ''' </summary>
    Public MustInherit Class Entity
        Inherits Solvetix.Core.PersistentObjectBase
        Implements IDomainObject

        ''' <summary>
        ''' Backing field for ObjectStatus. It starts at the enum's 0 value, and nothing in this
        ''' class changes it.
        ''' </summary>
        Private _objStatus As InnerObjectStatusEnum

        ''' <summary>
        ''' Each subclass maps ID to its own integer primary key, boxing it on read and applying
        ''' CInt on write.
        ''' </summary>
        Public MustOverride Property ID() As Object Implements IDomainObject.ID

        ''' <summary>
        ''' Report objects report no holding list, for every subclass unless one overrides this.
        ''' </summary>
        Public Function GetHolder() As IDomainObjectList Implements IDomainObject.GetHolder
            Return Nothing
        End Function

        ''' <summary>
        ''' Reports no children of any type; subclasses may override it, though none shown here do.
        ''' </summary>
        Public Overridable Function HasChildrenOfType(ByVal objectType As System.Type) As Boolean Implements IDomainObject.HasChildrenOfType
            Return False
        End Function

        Public Overridable Property ObjectStatus() As InnerObjectStatusEnum Implements IDomainObject.ObjectStatus
            Get
                Return _objStatus
            End Get
            Set(ByVal Value As InnerObjectStatusEnum)
                _objStatus = Value
            End Set
        End Property

        ''' <summary>
        ''' Always returns Nothing, and the setter discards the value, so a parent assigned here is
        ''' not kept.
        ''' </summary>
        Public Overridable Property Parent() As IDomainObject Implements IDomainObject.Parent
            Get
                Return Nothing
            End Get
            Set(ByVal Value As IDomainObject)
            End Set
        End Property

        Public Overridable ReadOnly Property ParentType() As System.Type Implements IDomainObject.ParentType
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property SupportedChildrenTypes() As IList Implements IDomainObject.SupportedChildrenTypes
            Get
                ' Builds a new empty list on every read. ArrayList.ReadOnly makes Add on it throw
                ' NotSupportedException.
                Return ArrayList.ReadOnly(New ArrayList)
            End Get
        End Property

        ''' <summary>
        ''' Report objects carry no custom fields.
        ''' </summary>
        Public Overridable ReadOnly Property MDEntityID() As Integer Implements IDomainObject.MDEntityID
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for any field name, matching MDEntityID 0; SetMDProperty below likewise
        ''' ignores what it is given.
        ''' </summary>
        Protected Overridable Function GetMDProperty(ByVal fieldName As String) As Object Implements IDomainObject.GetMDProperty
            Return Nothing
        End Function

        Protected Overridable Sub SetMDProperty(ByVal fieldName As String, ByVal propertyValue As Object) Implements IDomainObject.SetMDProperty
        End Sub

    End Class

End Namespace
