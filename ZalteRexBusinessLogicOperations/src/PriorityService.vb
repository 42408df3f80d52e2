''' <summary>
''' Reads priorities through the DACPriorities mapper registered for Priority in MapperRegistry.
''' RequestList builds a collection from the mapper's list table, creating each object from its row
''' and then copying the row's column values onto it. The shared lookups pass deletion checks and
''' single-priority searches by Name or Number to the same mapper.
''' </summary>
Public Class PriorityService
    Public Shared ReadOnly Property Mapper() As DataFacade.Operations.DACPriorities
        Get
            Return CType(Solvetix.Core.Mapping.MapperRegistry.GetMapper(GetType(Entities.Priority)), DataFacade.Operations.DACPriorities)
        End Get
    End Property

    Public Function RequestList() As Entities.PriorityCollection
        Dim Prioritys As DataTable = Mapper.GetPrioritiesList()
        Dim col As New Entities.PriorityCollection
        Dim Priority As Entities.Priority
        For Each dr As DataRow In Prioritys.Rows
            Priority = CType(Mapper.CreateObject(dr), Entities.Priority)
            Solvetix.Core.MapperHelper.AssignPropertyValuesFromDR(dr, Priority)
            col.Add(Priority)
        Next
        Return col
    End Function

    Public Shared Function CanDelete(ByVal prior As Entities.Priority) As Boolean
        Return Mapper.CanRemovePriority(prior.PriorityID)
    End Function

    Public Shared Function GetPriorityByName(ByVal priorityName As String) As Entities.Priority
        ' Searches by a single property and value pair; GetPriorityByNumber below does the same on
        ' Number.
        Return CType(Mapper.Find(GetType(Entities.Priority), New Solvetix.Core.PropertyDescriptionEntry() {New Solvetix.Core.PropertyDescriptionEntry("Name", priorityName)}), Entities.Priority)
    End Function

    Public Shared Function GetPriorityByNumber(ByVal priorityNumber As Int32) As Entities.Priority
        Return CType(Mapper.Find(GetType(Entities.Priority), New Solvetix.Core.PropertyDescriptionEntry() {New Solvetix.Core.PropertyDescriptionEntry("Number", priorityNumber)}), Entities.Priority)
    End Function

End Class
