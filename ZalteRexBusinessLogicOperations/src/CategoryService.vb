''' <summary>
''' Task categories of projects, through the DACCategories mapper.
''' </summary>
Public Class CategoryService
    Public Shared ReadOnly Property Mapper() As DataFacade.Operations.DACCategories
        Get
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Entities.Category)), DataFacade.Operations.DACCategories)
        End Get
    End Property

    ''' <summary>
    ''' A category can be removed while no task uses it.
    ''' </summary>
    Public Shared Function CanRemove(ByVal categoryID As Integer) As Boolean
        Return DataFacade.Operations.DACCategories.GetTaskCountForCategory(categoryID) = 0
    End Function
End Class
