Imports System.Collections
Imports ZalteRex.Templates.Interfaces
Imports System.Data
Imports ZalteRex.BusinessLogic.Entities
Imports ZalteRex.Common
Imports ZalteRex.PermissionSystem
Imports ZalteRex.DataFacade.Operations
Imports ZalteRex.DataFacade
Imports ZalteRex.PermissionSystem.Service
Imports Solvetix.Core
Imports Solvetix.Core.Interfaces
Imports Solvetix.Core.Mapping

''' <summary>
''' Most members are Shared and work through the DACUsers mapper. Authenticate is the only instance
''' method and is reached through Instance.
''' </summary>
Public Class UserService
  Public Shared ReadOnly Instance As New UserService
	''' <summary>
	''' Selects which check HasUser runs, with values 0 to 4 in declaration order.
	''' </summary>
	Public Enum ItemUserHasEnum
						Bug
						Task
    BugOpenClosedBy
    TimeEntry
    Project
	End Enum

  ''' <summary>
  ''' User IDs listed here are refused by CanRemove whatever data they own; the list holds 1 only.
  ''' </summary>
  Public Shared ReadOnly UsersCanNotEditRemove As Integer() = New Integer() {1}
  Shared ReadOnly Property Mapper() As DACUsers
    Get
      Return DirectCast(MapperRegistry.GetMapper(GetType(User)), DACUsers)
    End Get
  End Property

  Public Shared Function AddNewUser(ByVal astrUserName As String, ByVal aiRole As Integer, _
  ByVal astrEmail As String, ByVal astrDisplayName As String, ByVal astrPwd As String, ByVal hourlyRate As Decimal) As User
    Dim locAlreadyExists As User
    Try
      ' The lookup signals "no such user" with ObjectNotFoundException, which is treated as the
      ' name being free. A found user aborts creation with UserAlreadyExistsException carrying
      ' that user.
      locAlreadyExists = Mapper.GetUserByUserName(astrUserName.Trim())
    Catch objNotFound As ObjectNotFoundException
      locAlreadyExists = Nothing
    End Try
    If Not locAlreadyExists Is Nothing Then
      Throw New UserAlreadyExistsException(locAlreadyExists)
    End If

    Dim locUser As New User
    Dim locRole As Role = DirectCast(MapperRegistry.GetMapper(GetType(Role)).Find(aiRole), Role)
    With locUser
      .UserName = astrUserName
      .RoleID = aiRole
      .DisplayName = astrDisplayName
      .Email = astrEmail
      .Enabled = True
      .Password = astrPwd
      .HourlyRate = hourlyRate
      ' The user starts with a copy of the role's permission XML.
      .PermissionXML = locRole.PermissionXML
    End With
    Dim res As MapperBase.SaveResultEnum = Mapper.Save(locUser)
    ' Only an Insert result counts as success. After it, an options record with completed projects
    ' and tooltips shown is saved for locUser.UserID as read after Save.
    If res = MapperBase.SaveResultEnum.Insert Then
      Dim locOps As New UserOptions
      locOps.ShowCompletedPjs = True
      locOps.Tooltips = True
      locOps.UserID = locUser.UserID
      locOps.MyMapper.Save(locOps)
      Return locUser
    Else
      Throw New UserServiceException
    End If
  End Function

  Public Shared Sub UpdateUser(ByVal aiID As Integer, ByVal astrUserName As String, ByVal aiRole As Integer, _
    ByVal astrEmail As String, ByVal astrDisplayName As String, ByVal astrPwd As String, _
    ByVal bEnabled As Boolean, ByVal hourlyRate As Decimal)
    ' When the ID or role is 0, or the name, email or display name is blank, the sub returns
    ' without saving anything. A blank password is allowed and keeps the stored one.
    If aiID <> 0 And astrUserName.Trim <> "" And _
        aiRole <> 0 And astrEmail.Trim <> "" And _
        astrDisplayName.Trim <> "" Then
      Dim locUser As User = DirectCast(Mapper.Find(aiID), User)
      ' The duplicate-name check runs only when the name differs from the stored one, so saving a
      ' user under their own name does not trip it.
      If locUser.UserName <> astrUserName Then
        Dim locAlreadyExists As User
        Try
          locAlreadyExists = Mapper.GetUserByUserName(astrUserName.Trim)
        Catch objNotFound As ObjectNotFoundException
          locAlreadyExists = Nothing
        End Try

        If Not locAlreadyExists Is Nothing Then
          Throw New UserAlreadyExistsException(locAlreadyExists)
        End If
      End If

      If Not locUser Is Nothing Then
        Dim lastRoleId As Integer = locUser.RoleID
        With locUser
          .UserName = astrUserName
          .RoleID = aiRole
          .DisplayName = astrDisplayName
          .Email = astrEmail
          .Enabled = bEnabled
          .HourlyRate = hourlyRate
          If astrPwd <> "" Then .Password = astrPwd
          ' The permission XML is reloaded from the role only when the role changes, so the user's
          ' current permissions are kept while the role stays the same.
          If lastRoleId <> aiRole Then
            Dim locRole As Role = DirectCast(MapperRegistry.GetMapper(GetType(Role)).Find(aiRole), Role)
            .PermissionXML = locRole.PermissionXML
          End If
        End With
        Dim res As MapperBase.SaveResultEnum = Mapper.Save(locUser)
        ' Any save result other than Update throws UserServiceException.
        If res = MapperBase.SaveResultEnum.Update Then
        Else
          Throw New UserServiceException
        End If
      End If
    End If
  End Sub

  Public Shared Sub UpdatePermissions(ByVal PermissionXML As String, ByVal RoleID As Integer, ByVal UserID As Integer, ByVal Name As String)
    ' The four values are passed to the stored procedure positionally, in this order.
    StorageProxy.Storage.ExecuteCommand("sp_SetPermissionsProjectMembers", PermissionXML, RoleID, UserID, Name)
  End Sub

  Public Shared Function AddCustomerDetails(ByVal companyName As String, ByVal address1 As String, ByVal address2 As String _
      , ByVal city As String, ByVal country As String, ByVal fax As String, _
      ByVal hourlyRate As Decimal, ByVal notes As String, ByVal phone1 As String, _
      ByVal phone2 As String, ByVal ZIP As String, ByVal userID As Integer, ByVal state As String) As CustomerDetails
    Dim locUser As CustomerDetails = New CustomerDetails
    With locUser
      .Address1 = address1
      .Address2 = address2
      .City = city
      .CompanyName = companyName
      .Country = country
      .Fax = fax
      .HourlyRate = hourlyRate
      .Notes = notes
      .Phone1 = phone1
      .Phone2 = phone2
      .ZIP = ZIP
      .State = state
    End With
    Dim res As MapperBase.SaveResultEnum = _
        MapperRegistry.GetMapper(GetType(CustomerDetails)).Save(locUser)
    ' Only an Insert result returns the new record; any other result throws.
    If res = MapperBase.SaveResultEnum.Insert Then
      Return locUser
    Else
      Throw New UserServiceException
    End If
  End Function

  Public Shared Sub UpdateCustomerDetails(ByVal companyName As String, ByVal address1 As String, ByVal address2 As String _
    , ByVal city As String, ByVal country As String, ByVal fax As String, _
    ByVal hourlyRate As Decimal, ByVal notes As String, ByVal phone1 As String, _
    ByVal phone2 As String, ByVal ZIP As String, ByVal userID As Integer, ByVal custID As Integer, ByVal state As String)
    ' Loads the record by custID and overwrites every field with the passed values; saving must
    ' report Update.
    Dim locUser As CustomerDetails = DirectCast(MapperRegistry.GetMapper(GetType(CustomerDetails)).Find(custID), CustomerDetails)
    With locUser
      .Address1 = address1
      .Address2 = address2
      .City = city
      .CompanyName = companyName
      .Country = country
      .Fax = fax
      .HourlyRate = hourlyRate
      .Notes = notes
      .Phone1 = phone1
      .Phone2 = phone2
      .ZIP = ZIP
      .State = state
    End With

    Dim res As MapperBase.SaveResultEnum = _
        MapperRegistry.GetMapper(GetType(CustomerDetails)).Save(locUser)
    If res = MapperBase.SaveResultEnum.Update Then
      Return
    Else
      Throw New UserServiceException
    End If
  End Sub

    Public Function Authenticate(ByVal userName As String, ByVal password As String) As String
        ' Loads the whole user list and searches it by name.
        Dim locUC As UserCollection = Mapper.GetUsers()
        Dim locUser As User = locUC.FindByName(userName)
        If locUser Is Nothing Then Return ""
        ' Success returns the stored UserName. An unknown user, a wrong password or a disabled
        ' account all return "", so callers must treat "" as a failed login.
        If locUser.Password = password And locUser.Enabled Then
            Return locUser.UserName
        Else : Return ""
        End If
  End Function

  Public Shared Function HasUser(ByVal whatUserHas As ItemUserHasEnum, ByVal userID As Integer)
    Dim Mapper = CType(MapperRegistry.GetMapper(GetType(User)), DACUsers)
    ' A value outside the five cases falls through the Select, and the function then returns
    ' Nothing.
    Select Case whatUserHas
      Case ItemUserHasEnum.Bug
        Return DACUsers.HasBug(userID)
      Case ItemUserHasEnum.Task
        Return Mapper.HasTask(userID)
      Case ItemUserHasEnum.BugOpenClosedBy
        Return DACUsers.HasBugOpenCloseBy(userID)
      Case ItemUserHasEnum.TimeEntry
        Return DACUsers.HasTimeEntry(userID)
      Case ItemUserHasEnum.Project
        Return DACUsers.HasProject(userID)
    End Select
  End Function

  Public Shared Function CannotRemoveProjectMember(ByVal pm As ProjectMember) As Boolean
    Dim Mapper = CType(MapperRegistry.GetMapper(GetType(User)), DACUsers)
    Dim proj As Project = CType(ProjectService.Mapper.Find(pm.ProjectID), Project)
    ' A member with tasks, or failing that with time entries, in the project cannot be removed;
    ' tasks are checked first.
    If DACUsers.ProjectMemberHasTasks(pm) Then Return True
    If DACUsers.ProjectMemberHasTimeEntries(pm) Then Return True
    Return False
  End Function

  Public Shared Function CanRemove(ByVal userID As Integer)
    ' Protected IDs are refused before the database is asked whether the user has projects.
    For Each i As Integer In UsersCanNotEditRemove
      If userID = i Then Return False
    Next
    Return Not HasUser(ItemUserHasEnum.Project, userID)
  End Function

  Public Shared Function GetUserByName(ByVal name As String) As User
    Return DirectCast(Mapper.Find(GetType(User), New PropertyDescriptionEntry("UserName", name)), User)
  End Function
  Public Shared Sub RemoveUser(ByVal userID As Integer)
    ' A False result from Delete is turned into UserServiceException.
    If (Mapper.Delete(Mapper.Find(userID))) Then Else Throw (New UserServiceException)
  End Sub

  Public Shared Function RequestList(ByVal queryUser As User) As DataTable
    Return Mapper.GetUserList()
  End Function

  Private Shared Function convertArrayListToIntArray(ByVal arrList As ArrayList) As Integer()
    ' An empty list gives a zero-length array (upper bound -1). CopyTo throws if an element cannot
    ' be stored as Integer.
    Dim intArr(arrList.Count - 1) As Integer
    arrList.CopyTo(intArr, 0)
    Return intArr
  End Function

  Public Shared Function RequestUsersWithTasks(ByVal queryUser As User) As DataTable
    Dim allowedProjects As DataTable = PermissionService.GetAllowedProjectsWithPermissions(queryUser).Tables(0)
    Dim query As String
    Dim projects As New ArrayList
    ' Keeps only projects whose per-project PermissionSet grants Assign to queryUser.
    For Each locRow As DataRow In allowedProjects.Rows
      Dim security As PermissionSet = PermissionSet.FromXml(CStr(locRow.Item("Security")))
      If security.GetPermission("Assign") Then projects.Add(locRow.Item("ProjectID"))
    Next
    Dim projectsInt As Integer() = convertArrayListToIntArray(projects)
    query = "SELECT DISTINCT(AssignedToId), AssignedToName " & _
            "FROM vwTaskAssignee " & _
            "WHERE NOT AssignedToName IS NULL " & _
            "AND ProjectID IN ? " & _
            "ORDER BY AssignedToName"
    ' The project ID array is the single value bound to the ? placeholder. Rows are distinct
    ' assignees with a name, sorted by name.
    Return StorageProxy.Storage.ExecuteCommand("TextCommand", query, New Object() {projectsInt}).Tables(0)
  End Function

  Public Shared Function RequestUsersWithTimeEntries(ByVal queryUser As User) As DataTable
    Dim allowedProjects As DataTable = PermissionService.GetAllowedProjectsWithPermissions(queryUser).Tables(0)
    Dim query As String
    Dim projects As New ArrayList
    For Each locRow As DataRow In allowedProjects.Rows
      Dim security As PermissionSet = PermissionSet.FromXml(CStr(locRow.Item("Security")))
      ' Same selection as RequestUsersWithTasks, but the filter here is the ShowResourceReport
      ' permission.
      If security.GetPermission("ShowResourceReport") Then projects.Add(locRow.Item("ProjectID"))
    Next
    Dim projectsInt As Integer() = convertArrayListToIntArray(projects)
    ' The inner join with TT_EntryLog limits the result to assignees of tasks that have at least
    ' one log entry.
    query = "SELECT DISTINCT(tsa.AssignedToId), tsa.AssignedToName " & _
            "FROM vwTaskAssignee tsa " & _
            "INNER JOIN TT_EntryLog lg ON lg.TaskID = tsa.TaskID " & _
            "WHERE NOT tsa.AssignedToName IS NULL " & _
            "AND tsa.ProjectID IN ? " & _
            "ORDER BY tsa.AssignedToName"
    Return StorageProxy.Storage.ExecuteCommand("TextCommand", query, New Object() {projectsInt}).Tables(0)
  End Function

End Class
