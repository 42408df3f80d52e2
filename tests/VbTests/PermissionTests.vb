Imports Solvetix.Core.Mapping
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.PermissionSystem
Imports PS = ZalteRex.PermissionSystem.PermissionService

''' <summary>The permission service's answers for the default roles, from the user's and the project member's sets.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class PermissionTests
    Public Sub New()
        DataFixture.Ensure()
    End Sub

    ' A user of the role, with the role's permissions, and a project where the user is a member under that role.
    Private Shared Function Member(roleID As Integer, ByRef project As Project) As User
        ' The role's PermissionXML is copied onto both the user and the project membership, so
        ' user-level and project-level checks read the same set.
        Dim role = CType(MapperRegistry.GetMapper(GetType(Role)).Find(roleID), Role)
        ' The GUID user name keeps users unique across runs; the display name is just the role's
        ' name.
        Dim u = EntityTests.Save(New User With {.UserName = "u" & Guid.NewGuid().ToString("N"), .DisplayName = role.Name, .RoleID = roleID, .Enabled = True, .PermissionXML = role.PermissionXML})
        ' Saves an options row for the new user alongside the user record.
        EntityTests.Save(New UserOptions With {.UserID = u.UserID, .ShowCompletedPjs = True, .Tooltips = True})
        project = EntityTests.NewProject()
        ' Status 1 is written back through the Project mapper before the membership is added.
        project.StatusNumber = 1
        Dim o As Solvetix.Core.Interfaces.IDomainObject = project
        MapperRegistry.GetMapper(GetType(Project)).Update(o)
        ' The user joins its own project under the same role as its user record.
        EntityTests.Save(New ProjectMember With {.ProjectID = project.ProjectID, .UserID = u.UserID, .RoleID = roleID, .PermissionXML = role.PermissionXML})
        Return u
    End Function

    <Fact>
    Public Sub AdministratorMayDoEverything()
        ' User 1 serves as the administrator in every test of this class.
        Dim admin = CType(MapperRegistry.GetMapper(GetType(User)).Find(1), User)
        Assert.Equal(SecurityDemandListResultEnum.All, PS.CanEditRight(admin, ObjectTypeEnum.Project))
        Assert.Equal(SecurityDemandListResultEnum.All, PS.CanDeleteRight(admin, ObjectTypeEnum.User))
        Assert.True(PS.CanCreateRight(admin, ObjectTypeEnum.Request))
        ' Task ID 1 is used only as some task the admin is not a member for; the answer is still
        ' Edit.
        Assert.Equal(SecurityDemandObjectResultEnum.Edit, PS.DemandObjectRight(admin, ObjectTypeEnum.Task, New Task With {.TaskID = 1}))
    End Sub

    <Fact>
    Public Sub ProjectManagerRunsOwnProjectsButNotUsers()
        Dim p As Project = Nothing
        ' Role 2, the role the tests call project manager.
        Dim pm = Member(2, p)
        Assert.True(PS.ProjectCanEditRight(pm, ObjectTypeEnum.Task, p, New Task With {.TaskID = 1}))
        Assert.True(PS.ProjectCanAssignRight(pm, p))
        Assert.Contains(p.ProjectID, PS.GetAuthorizedProjectList(pm))
        Assert.True(PS.SafeGetUserSecurityForProject(pm, p).GetPermission(User.PermAssign))
        Assert.Equal(SecurityDemandListResultEnum.Denied, PS.CanEditRight(pm, ObjectTypeEnum.User))
        ' Denied even when the object is the manager's own user record.
        Assert.Equal(SecurityDemandObjectResultEnum.Denied, PS.DemandObjectRight(pm, ObjectTypeEnum.User, pm))
    End Sub

    <Fact>
    Public Sub LimitedCustomerFilesBugsAndRequestsOnly()
        Dim p As Project = Nothing
        ' Role 4, the limited customer.
        Dim customer = Member(4, p)
        Assert.True(PS.ProjectCanCreateRight(customer, ObjectTypeEnum.Bug, p))
        Assert.False(PS.ProjectCanCreateRight(customer, ObjectTypeEnum.Task, p))
        Assert.False(PS.ProjectCanEditRight(customer, ObjectTypeEnum.Project, p, p))
        ' Task 1 lies outside the customer's project, so the answer is Denied.
        Assert.Equal(SecurityDemandObjectResultEnum.Denied, PS.DemandObjectRight(customer, ObjectTypeEnum.Task, New Task With {.TaskID = 1}))
        Assert.False(PS.ProjectCanAssignRight(customer, p))
    End Sub

    <Fact>
    Public Sub DeveloperSeesOwnTimeEntriesOnly()
        Dim p As Project = Nothing
        ' Role 3, the developer.
        Dim developer = Member(3, p)
        Assert.Equal(SecurityDemandObjectResultEnum.Edit, PS.DemandObjectRight(developer, ObjectTypeEnum.TimeEntry, New TimeEntry With {.UserID = developer.UserID, .ProjectID = p.ProjectID}))
        ' Same project, and only UserID differs: the developer's own entry gives Edit, while one
        ' by user 1 gives Denied.
        Assert.Equal(SecurityDemandObjectResultEnum.Denied, PS.DemandObjectRight(developer, ObjectTypeEnum.TimeEntry, New TimeEntry With {.UserID = 1, .ProjectID = p.ProjectID}))
    End Sub
End Class
