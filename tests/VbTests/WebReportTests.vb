Imports System.IO
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.BusinessLogic.Operations

''' <summary>Time log and report pages (issue 10) over HTTP: a project with one task of the administrator's.</summary>
<Collection("Solvetix.Core.Configuration")>
Public Class WebReportTests
    Implements IDisposable
    Private ReadOnly Admin As User

    Public Sub New()
        DataFixture.Ensure()
        System.Web.HttpContext.Current = New System.Web.HttpContext(New System.Web.HttpRequest("", "http://localhost/", ""), New System.Web.HttpResponse(New StringWriter()))
        Admin = CType(UserService.Mapper.Find(1), User)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        System.Web.HttpContext.Current = Nothing
    End Sub

    ' As the project page makes it: the administrator its only member, as project manager (role 2), with one task.
    Private Function NewTask() As Task
        Dim creator As New ProjectMember() With {.UserID = Admin.UserID, .RoleID = 2}
        creator.PermissionXML = creator.Role.PermissionXML
        Dim prj = ProjectService.AddNewProject("Web " & Guid.NewGuid().ToString("N").Substring(0, 8), "d", "", "", Project.BillingTypeEnum.ResourceHourly, 0, 1,
            "<autoassign><bugs userID=""0"" /><requests userID=""0"" /></autoassign>", Nothing, New ProjectMemberCollection() From {creator}, Nothing, 0, 0,
            Nothing, Nothing, Admin, 0, 2, "Troubleshooting", "Development")
        Return TaskService.AddNewTask(Admin, "d", "Logged task", "", "", prj.ProjectID, 0, TaskStatus.DefaultStatuses.Available,
            CType(prj.Categories(0), Category).CategoryID, New Integer() {Admin.UserID}, Nothing, True, Task.BillingTypeEnum.None, 0D, "", 0, 2)
    End Function

    <Fact>
    Public Sub Seed()
        Assert.True(NewTask().TaskID > 0)
    End Sub
End Class
