Namespace Operations
    ''' <summary>
    ''' Reuses DACUsers but maps ProjectMember entities to TT_ProjectMembers, keyed by MemberID. All
    ''' other DACUsers members are inherited unchanged.
    ''' </summary>
    Public Class DACProjectMember
        Inherits DACUsers

#Region " Generated code "
        ''' <summary>
        ''' As overrides, these values are what callers get even when they hold this object as a
        ''' DACUsers or MapperBase.
        ''' </summary>
        Public Overrides ReadOnly Property PKName() As String
            Get
                Return "MemberID"
            End Get
        End Property

        ''' <summary>
        ''' The collection and item types are named by full namespace-qualified strings, so renaming
        ''' an entity class will not flag these at compile time.
        ''' </summary>
        Public Overrides ReadOnly Property PersistentCollectionType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.ProjectMemberCollection"
            End Get
        End Property

        Public Overrides ReadOnly Property PersistentType() As String
            Get
                Return "ZalteRex.BusinessLogic.Entities.ProjectMember"
            End Get
        End Property
        ''' <summary>
        ''' Unlike the string properties, this Type is checked at compile time and names the same
        ''' class as PersistentType.
        ''' </summary>
        Public Overrides ReadOnly Property DomainObjectType() As System.Type
            Get
                Return GetType(ZalteRex.BusinessLogic.Entities.ProjectMember)
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "TT_ProjectMembers"
            End Get
        End Property
#End Region


    End Class
End Namespace
