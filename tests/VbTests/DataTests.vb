Imports ZalteRex.BusinessLogic.Operations

''' <summary>The database script's default data, read back through the data facade as the pages list it.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class DataTests
    Public Sub New()
        DataFixture.Ensure()
    End Sub

    <Fact>
    Public Sub DefaultRolesStatusesAndPrioritiesAreListed()
        Dim roles = RoleService.RequestList()
        Assert.Equal(8, roles.Rows.Count)
        Assert.Equal("Customer - Limited Access", roles.Select("RoleID = 4")(0)("Name"))
        Dim statuses As DataTable = StatusService.Mapper.GetStatusList()
        Assert.True(statuses.Select("TreatAsCompleted = 1").Length > 0)
        Dim priorities As DataTable = PriorityService.Mapper.GetPrioritiesList()
        Assert.Equal(4, priorities.Rows.Count)
    End Sub
End Class
